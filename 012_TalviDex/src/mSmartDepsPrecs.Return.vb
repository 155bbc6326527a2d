Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend Module mSmartDepsPrecs

    ''' <summary>
    ''' Selects again the cell that was active when a smart auditing window first moved Excel's
    ''' selection to a traced cell (_prevCell), and forgets it.
    ''' </summary>
    Public Sub ReturnToAuditedCell()
        If _prevCell Is Nothing Then Return
        Dim cell As Excel.Range = _prevCell
        _prevCell = Nothing
        CType(cell.Worksheet.Parent, Excel.Workbook).Activate()
        cell.Worksheet.Activate()
        cell.Select()
    End Sub
End Module
