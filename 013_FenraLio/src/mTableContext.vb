Imports DMLinkLibB

Partial Module mTable

    ''' <summary>
    ''' A cell's context, "table name + column head + row head": the table's caption, the text of
    ''' the first row's cell in the cell's column and of the first cell of its row.
    ''' </summary>
    Public Function GetContextFromHTMLTableCell(ByVal vTable As mshtml.IHTMLTable, ByVal vRowIndex As Integer, ByVal vCellIndex As Integer, ByVal vBHO As iDMBHO) As String
        Dim lParts As New List(Of String)
        Dim lCaption As Object = CObj(vTable).caption
        If lCaption IsNot Nothing Then lParts.Add(CStr(lCaption.innerText))
        If vRowIndex > 0 Then lParts.Add(CellText(vTable, 0, vCellIndex))
        If vCellIndex > 0 Then lParts.Add(CellText(vTable, vRowIndex, 0))
        Return String.Join(" ", lParts.Select(Function(p) iDMTable.CleanStringForContext(p)).Where(Function(p) p <> ""))
    End Function

    Private Function CellText(ByVal vTable As mshtml.IHTMLTable, ByVal vRowIndex As Integer, ByVal vCellIndex As Integer) As String
        If vRowIndex >= vTable.rows.length Then Return ""
        Dim lCells = CType(vTable.rows.item(vRowIndex), mshtml.IHTMLTableRow).cells
        If vCellIndex >= lCells.length Then Return ""
        Return CType(lCells.item(vCellIndex), mshtml.IHTMLElement).innerText
    End Function

    ''' <summary>The cell's style from its text: numeric or not, and currency, percent or negative.</summary>
    Private Sub SetTableCellFormats(ByVal vCell As iDMTableCell)
        vCell.Style.IsNumeric_Renamed = oDMLinkLib.iPublic.iParseLib.IsValidNumber(vCell.Text, , , vCell.Style)
    End Sub
End Module
