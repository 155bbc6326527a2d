' Holds the settings for aligning shapes into a PowerPoint table and exposes them to the
' configurator window for data binding. The constructor checks its inputs and builds one
' Configuration object with default values, and every editable property reads from and writes
' straight into that object. PropertyChanged is raised only when a value really changes. Choosing
' a different target table also resets the start row and column and refreshes the properties
' derived from the table. The window hands Configuration to its callback once
' CanShapesFitIntoTable reports that the shapes fit.
Imports DMUtilities.Models
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToTable
Public Class ConfiguratorViewModel
    Implements INotifyPropertyChanged

    Private _Configuration As Operation.Configuration
    Private _NumberOfShapes As Integer
    Private _AvailableTables As PowerPoint.Table()

    Sub New(ByVal numberOfShapes As Integer, availableTables As PowerPoint.Table())

        ' A null array and an empty array both raise ArgumentOutOfRangeException, not
        ' ArgumentNullException.
        If availableTables Is Nothing OrElse availableTables.Length < 1 Then
            Throw New ArgumentOutOfRangeException("availableTables")
        End If

        If (numberOfShapes < 1) Then
            Throw New ArgumentOutOfRangeException("numberOfShapes")
        End If

        _NumberOfShapes = numberOfShapes
        _AvailableTables = availableTables
        ' Defaults start at cell (1,1) in a row, read left to right, with no resizing. TargetTable
        ' is not set here, so it must be assigned before MaxRowIndex, MaxColumnIndex or TableName
        ' say anything about a real table.
        _Configuration = New Operation.Configuration With
            {
                .AlignShapesInto = AlignInto.Row,
                .OrderShapesBy = ShapeToolsUtilities.OrderBy.LeftToRightReadingOrder,
                .StartColumn = 1,
                .StartRow = 1,
                .ResizeShape = False
            }
    End Sub

    Public ReadOnly Property Configuration As Operation.Configuration
        Get
            Return _Configuration
        End Get
    End Property

    Public ReadOnly Property NumberOfShapes As Integer
        Get
            Return _NumberOfShapes
        End Get
    End Property

    Public ReadOnly Property AvailableTables As PowerPoint.Table()
        Get
            Return _AvailableTables
        End Get
    End Property

    Public Property TargetTable As PowerPoint.Table
        Get
            Return Configuration.TargetTable
        End Get
        Set(value As PowerPoint.Table)
            ' The test compares object references, so assigning the same table again raises no
            ' notifications and keeps the current start indices.
            If Configuration.TargetTable IsNot value Then
                Configuration.TargetTable = value
                OnPropertyChanged("TargetTable")

                ' Reset the slider
                RowStartIndex = 1
                ColumnStartIndex = 1

                ' These three derive from TargetTable and have no setters, so they must be
                ' announced here or bound controls would keep showing the old table's limits and
                ' name.
                OnPropertyChanged("MaxRowIndex")
                OnPropertyChanged("MaxColumnIndex")
                OnPropertyChanged("TableName")
            End If
        End Set

    End Property

    Public Property AlignShapesInto As AlignInto
        Get
            Return Configuration.AlignShapesInto
        End Get
        Set(value As AlignInto)
            If (Configuration.AlignShapesInto <> value) Then
                Configuration.AlignShapesInto = value
                OnPropertyChanged("AlignShapesInto")
            End If
        End Set
    End Property

    Public Property OrderShapesBy As ShapeToolsUtilities.OrderBy
        Get
            Return Configuration.OrderShapesBy
        End Get
        Set(value As ShapeToolsUtilities.OrderBy)
            If Configuration.OrderShapesBy <> value Then
                Configuration.OrderShapesBy = value
                OnPropertyChanged("OrderShapesBy")
            End If
        End Set
    End Property

    Public Property RowStartIndex As Integer
        Get
            Return Configuration.StartRow
        End Get
        Set(value As Integer)
            If Configuration.StartRow <> value Then
                Configuration.StartRow = value
                OnPropertyChanged("RowStartIndex")
            End If
        End Set
    End Property

    Public Property ColumnStartIndex As Integer
        Get
            Return Configuration.StartColumn
        End Get
        Set(value As Integer)
            If Configuration.StartColumn <> value Then
                Configuration.StartColumn = value
                OnPropertyChanged("ColumnStartIndex")
            End If
        End Set
    End Property

    Public Property ResizeShape() As Boolean
        Get
            Return Configuration.ResizeShape
        End Get
        Set(ByVal value As Boolean)
            If Configuration.ResizeShape <> value Then
                Configuration.ResizeShape = value
                OnPropertyChanged("ResizeShape")
            End If
        End Set
    End Property

    Public ReadOnly Property MaxRowIndex As Integer
        Get
            ' With no table chosen, the upper bound is 0.
            If TargetTable Is Nothing Then Return 0

            Return TargetTable.Rows.Count
        End Get
    End Property

    Public ReadOnly Property MaxColumnIndex As Integer
        Get
            If TargetTable Is Nothing Then Return 0

            Return TargetTable.Columns.Count
        End Get
    End Property

    Public ReadOnly Property TableName As String
        Get
            If TargetTable Is Nothing Then Return "PowerPoint Table"
            ' A table's Parent is the shape that holds it, and that shape's Name is shown. A fixed
            ' label stands in until a table is chosen.
            Return CType(TargetTable.Parent, PowerPoint.Shape).Name

        End Get
    End Property

    Public ReadOnly Property ShapeCount As Integer
        Get
            Return NumberOfShapes
        End Get
    End Property

    Public ReadOnly Property AllowTableReselection As Boolean
        Get
            ' Reselection is offered only when there are at least two tables to choose between.
            Return AvailableTables.Length > 1
        End Get
    End Property

    Public Function CanShapesFitIntoTable() As Boolean
        ' The fit check is left to the configuration, which gets the shape count from the
        ' constructor.
        Return Configuration.CanFit(NumberOfShapes)
    End Function

#Region "Notification Changed Logic"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every caller in this class passes the property name explicitly, so the CallerMemberName
    ''' default is not used here.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional ByVal name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
#End Region

End Class
End Namespace
