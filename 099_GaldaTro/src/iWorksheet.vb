Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office
Imports EvtaTra.Utilities

Public Class iWorksheet
    ''' <summary>
    ''' Returns the cell at the last used row and last used column, which may itself be empty:
    ''' content at B10 and F3 gives F10. Returns Nothing on a blank sheet.
    ''' </summary>
    Public Shared Function FindLastUsedCell(Optional ByVal wks As Excel.Worksheet = Nothing) As Excel.Range
        If wks Is Nothing Then wks = HostApp.ActiveSheet

        'xlByRow is default, may have unused rows in find
        'with xlByRow and true last row, search for xlPrevious by column gives nothing in true last row
        Dim rngLastCellRow As Excel.Range
        Dim rngLastCellCol As Excel.Range
        ' Searching backwards from A1 wraps to the end of the sheet, so the first hit is the
        ' lowest row holding a value or formula.
        rngLastCellRow = wks.Cells.Find("*", wks.Range("A1"), Excel.XlFindLookIn.xlFormulas, , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlPrevious)
        If rngLastCellRow Is Nothing Then Return Nothing
        rngLastCellCol = wks.Cells.Find("*", wks.Range("A1"), Excel.XlFindLookIn.xlFormulas, , Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlPrevious)
        Return wks.Cells(rngLastCellRow.Row(), rngLastCellCol.Column())
    End Function

    Public Shared Function UsedRangeWithContent(Optional ByVal wks As Excel.Worksheet = Nothing) As Excel.Range
        If wks Is Nothing Then wks = HostApp.ActiveSheet
        Dim rngLastCell As Excel.Range = FindLastUsedCell(wks)
        If rngLastCell Is Nothing Then Return Nothing

        Return wks.Range("A1", rngLastCell)
    End Function

    Public Shared Function TryPasteIntoWorksheet(ByVal vWorksheet As Excel.Worksheet) As Boolean
        Try
            ' Five attempts in all; failures never propagate, so the caller only ever sees False.
            For iRetry As Integer = 1 To 5
                If SafelyPasteIntoWorksheet(vWorksheet) Then
                    Return True
                Else
                    If iRetry = 5 Then Throw New ApplicationException("The limit to paste into the worksheet has been reached.")
                    Logger.LogWarning(String.Format("Failed to paste into the worksheet on try {0}. Retrying.", iRetry + 1))
                End If
            Next
        Catch ex As Exception
            Logger.LogError("An error occured while attempting to paste into the worksheet", ex)
            Return False
        End Try
    End Function
    <DebuggerStepThrough()>
    Private Shared Function SafelyPasteIntoWorksheet(ByVal vWorksheet As Excel.Worksheet) As Boolean
        Try
            vWorksheet.Paste()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The worksheet's DM name, kept in the hidden sheet-level name vTagName so that it outlives a
    ''' renaming of the sheet; a sheet without one gets its present name.
    ''' </summary>
    Public Function AssignDMWksName(ByVal vWks As Excel.Worksheet, ByVal vTagName As String) As String
        For Each vName As Excel.Name In vWks.Names
            If vName.Name.EndsWith("!" & vTagName) OrElse vName.Name = vTagName Then Return CStr(vName.RefersTo).Trim("="c, """"c)
        Next
        vWks.Names.Add(vTagName, "=""" & vWks.Name & """", False)
        Return vWks.Name
    End Function
End Class
