' Code-behind for a selector control that creates its own ExceptionColorsSelectorViewModel and
' exposes it through ColorsSelectorViewModel.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class ExceptionColorsSelector
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private _colorsSelectorViewModel As ExceptionColorsSelectorViewModel
    Public Property ColorsSelectorViewModel As ExceptionColorsSelectorViewModel
        Get
            Return _colorsSelectorViewModel
        End Get
        Set(value As ExceptionColorsSelectorViewModel)
            _colorsSelectorViewModel = value
            ' Raising PropertyChanged lets bindings on this control follow the assignment made
            ' after InitializeComponent, or any later replacement.
            NotifyPropertyChanged("ColorsSelectorViewModel")
        End Set
    End Property
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ColorsSelectorViewModel = New ExceptionColorsSelectorViewModel()
    End Sub

End Class
