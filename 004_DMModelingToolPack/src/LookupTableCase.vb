' Backs one case row in a lookup-table case list. It exposes the case's name, cell-link flag, cell
' reference and position for binding, and raises PropertyChanged on every property set. Its remove
' command takes the list's ObservableCollection as its parameter, drops this case from it and
' moves each later case's Index down by one, so Index keeps matching the list position.
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports System.ComponentModel
Imports DMUtilities

Partial Public Class LookupTableCase
    Implements INotifyPropertyChanged

    Private _caseName As String
    Private _linkToCell As Boolean
    Private _cellRef As String
    Private _index As Integer

    ''' <summary>
    ''' Created on the first read of RemoveCommand and reused after that, so every binding shares
    ''' one command instance.
    ''' </summary>
    Private _removeCommand As RelayCommand

    Public Property CaseName As String
       Get
           Return _caseName
       End Get
       Set(ByVal inValue As String)
           _caseName = inValue
           NotifyPropertyChanged("CaseName")
       End Set
    End Property

    Public Property LinkToCell As Boolean
        Get
            Return _linkToCell
        End Get
        Set(ByVal inValue As Boolean)
            _linkToCell = inValue
            NotifyPropertyChanged("LinkToCell")
        End Set
    End Property

    Public Property CellRef As String
        Get
            Return _cellRef
        End Get
        Set(ByVal inValue As String)
            _cellRef = inValue
            NotifyPropertyChanged("CellRef")
        End Set
    End Property

    Public Property Index As Integer
        Get
            Return _index
        End Get
        Set(ByVal inValue As Integer)
            _index = inValue
            NotifyPropertyChanged("Index")
        End Set
    End Property

    Public ReadOnly Property RemoveCommand As ICommand
        Get
            _removeCommand = If(_removeCommand, New RelayCommand(AddressOf RemoveItemAndRearrangeItemSource))
            Return _removeCommand
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Property names are passed as literal strings; a string that does not match the property's
    ''' own name would leave bound controls stale.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub New(Optional name as String = "", Optional index As Integer = 0, Optional linkToCell As Boolean = False, Optional cellRef As String = "")
        CaseName = name
        Me.LinkToCell = linkToCell
        Me.CellRef = cellRef
        Me.Index = index
    End Sub

    ''' <summary>
    ''' The remove button of a case in the list: vItemSource (the list's items) loses this case and
    ''' the cases after it move up one.
    ''' </summary>
    Private Sub RemoveItemAndRearrangeItemSource(vItemSource As Object)
        ' A parameter that is not a list of cases, or a list that does not hold this case, leaves
        ' everything unchanged.
        Dim itemSource = TryCast(vItemSource, ObservableCollection(Of LookupTableCase))
        If itemSource Is Nothing Then Return
        Dim position As Integer = itemSource.IndexOf(Me)
        If position < 0 Then Return
        itemSource.RemoveAt(position)
        ' Runs after RemoveAt, so the positions from the removed one onward already hold the cases
        ' that followed it.
        FixIndexes(position, itemSource)
    End Sub

    Private Shared Sub FixIndexes(vIndexRemoved As Integer, vItemSource As ObservableCollection(Of LookupTableCase))
        ' Example: removing the case at position 1 from cases indexed 0, 1, 2 leaves two cases,
        ' and the one now at position 1 goes from Index 2 to 1. Removing the last case runs no
        ' pass at all.
        For i = vIndexRemoved To vItemSource.Count - 1
            vItemSource(i).Index -= 1
        Next i
    End Sub
End Class
