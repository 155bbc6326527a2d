' Records each worksheet's page-break display when constructed, then writes those values back
' later. The constructor keys the settings by sheet Index. RestorePageBreakWorksheets finds the
' workbook again by its saved name through mDOM.HostApp and stops with a logged error if the sheet
' count has changed. Otherwise it restores the settings sheet by sheet.
Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities

Public Class PageBreakRestorer
    Private ReadOnly _originalPageBreaks As New Dictionary(Of Integer, Boolean)
    Private ReadOnly _workbookName As String

    Public Sub New(workbook As Excel.Workbook)
        _workbookName = workbook.Name
        PopulatePageBreaksSettingsList(workbook)
    End Sub

    Private Sub PopulatePageBreaksSettingsList(workbook As Excel.Workbook)
        For Each worksheet As Excel.Worksheet In workbook.Worksheets
            ' Index is the sheet's position, so a sheet moved in the meantime gets the setting
            ' saved for its old position.
            _originalPageBreaks(worksheet.Index) = worksheet.DisplayPageBreaks
        Next
    End Sub

    Public Sub RestorePageBreakWorksheets()
        Dim workbook As Object = mDOM.HostApp.Workbooks(_workbookName)
        Dim worksheetCount As Integer = CInt(workbook.Worksheets.Count)
        If worksheetCount <> _originalPageBreaks.Count Then
            Logger.LogError(
                String.Format("The workbook name or the number of worksheets found did not correspond to data saved while restoring the page breaks.{0}Workbook saved: {1}, Worksheets saved: {2}, Worksheets found: {3}", Environment.NewLine, _workbookName, _originalPageBreaks.Count, worksheetCount))
            Return
        End If

        For Each worksheet As Excel.Worksheet In workbook.Worksheets
            Dim worksheetIndex As Integer
            Try
                worksheetIndex = worksheet.Index
                ' A missing index or a failed write is logged, and the loop goes on to the next
                ' sheet.
                worksheet.DisplayPageBreaks = _originalPageBreaks(worksheetIndex)
            Catch ex As Exception
                Logger.LogError(String.Format("Could not restore page breaks in workbook {0} for worksheet number {1}", _workbookName, worksheetIndex), ex)
            End Try
        Next
    End Sub
End Class
