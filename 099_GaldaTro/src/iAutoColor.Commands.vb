Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' AutoColor run on demand over the selection, the active sheet or every worksheet of the active
''' workbook: each filled cell takes the font colour the AutoColor rules give it (cells whose colour
''' the user chose to keep are left alone). Each range is one undo step under the command's name.
''' </summary>
Partial Public Class iAutoColor

    Public Sub AutoColorSelection()
        Dim selection As Excel.Range = TryCast(mDOM.HostApp.Selection, Excel.Range)
        If selection IsNot Nothing Then AutoColorRanges({selection}, AutoColorSelectionName)
    End Sub

    Public Sub AutoColorSheet()
        Dim sheet As Excel.Worksheet = TryCast(mDOM.HostApp.ActiveSheet, Excel.Worksheet)
        If sheet IsNot Nothing Then AutoColorRanges({sheet.UsedRange}, AutoColorSheetName)
    End Sub

    Public Sub AutoColorWorkbook()
        Dim workbook As Excel.Workbook = mDOM.HostApp.ActiveWorkbook
        If workbook Is Nothing Then Return
        AutoColorRanges(workbook.Worksheets.Cast(Of Excel.Worksheet)().Select(Function(sheet) sheet.UsedRange).ToList(), AutoColorWorkbookName)
    End Sub

    ''' <summary>
    ''' Colours the cells of the ranges and returns how many changed colour. A failure is logged
    ''' and ends the run.
    ''' </summary>
    Friend Function AutoColorRanges(ranges As IEnumerable(Of Excel.Range), displayName As String) As Integer
        Dim colored As Integer
        Try
            Dim colorSettings As New iColorSettingsCache()
            For Each area As Excel.Range In ranges
                mDOM.oUndoRedo?.CaptureGenericUndo2(area, displayName, iUndoRedo.dmCaptureFlagType.FontColor)
                For Each cell As Excel.Range In area.Cells
                    Dim target As New AutoColorDirectTarget(cell)
                    Dim newColor As Integer? = DetermineFontColorOfTarget(target, colorSettings, True)
                    If newColor.HasValue AndAlso newColor.Value <> target.SourceFontColor Then
                        FontColorApplier.Invoke(cell, newColor.Value)
                        colored += 1
                    End If
                Next
                mDOM.oUndoRedo?.SetGenericUndo()
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return colored
    End Function
End Class
