Imports BelreVo.Utilities.Office.Excel
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.Logger
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Unhidden columns are rehidden, and screen updating is restored, only in Dispose, so every
''' instance must be disposed.
''' </summary>
Friend Class RangeDisplayHelper
    Implements IDisposable

    Public Sub New()
        Me.New(HostApp)
    End Sub

    Friend Sub New(hostApp As Excel.Application)
        ' Screen updating stays disabled for the helper's lifetime, so the unhiding done while
        ' reading values is not seen.
        _screenUpdateDisabler = New ExcelDisableScreenUpdate(New ExcelApplication(hostApp))
    End Sub

    Friend Const MultipleCellsDisplayValue As String = "<cell range>"
    Friend Const EmptyCellDisplayValue As String = "<empty>"
    Friend Const UnknownCellDisplayValue As String = ""

    Private Sub RehideHiddenColumns()
        For Each column As Excel.Range In _columnsToRehide
            ' Each column is handled on its own; a failure is logged and the rest are still
            ' rehidden.
            Try
                column.Hidden = True
            Catch ex As Exception
                LogWarning("Failed to rehide column", ex)
            End Try
        Next
        _columnsToRehide.Clear()
    End Sub
    Private ReadOnly _columnsToRehide As New List(Of Excel.Range)
    Private _screenUpdateDisabler As ExcelDisableScreenUpdate = Nothing

    Public Function GetRangeDisplayValue(range As Excel.Range) As String
        Try
            If range Is Nothing Then
                Return UnknownCellDisplayValue
            End If

            ' A multi-cell range gets a placeholder instead of its text.
            If range.Cells IsNot Nothing AndAlso range.Cells.Count > 1 Then
                Return MultipleCellsDisplayValue
            End If

            If range.Value() Is Nothing Then
                Return EmptyCellDisplayValue
            End If

            ' Text returns what the column displays, so a hidden column is unhidden first and
            ' remembered for rehiding in Dispose.
            Dim entireColumn As Excel.Range = range.EntireColumn
            If CBool(entireColumn.Hidden) Then
                _columnsToRehide.Add(entireColumn)
                entireColumn.Hidden = False
            End If
            
            'Value type 'Value' could not be converted to String error fix
            'This issue happens specially when the translated text has numbers or it's a pure number cell
            'docs https://docs.microsoft.com/en-us/dotnet/visual-basic/language-reference/operators/widening-and-narrowing-conversions
            'The widening conversions never fail and never lose information. These conversions are called widening because narrowly defined data types are converted to more broadly defined types.
            Return CType(range.Text, String)
        Catch ex As Exception
            Logger.LogError($"Failed to get the value of the cell: {range.SafeGetFullAddress()}", ex)
            Return UnknownCellDisplayValue
        End Try
    End Function

#Region "IDisposable Support"
    Private _isDisposed As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _isDisposed Then
            If disposing Then
                RehideHiddenColumns()
                If _screenUpdateDisabler IsNot Nothing Then
                    Call _screenUpdateDisabler.Dispose()
                    _screenUpdateDisabler = Nothing
                End If
            End If
        End If

        _isDisposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
