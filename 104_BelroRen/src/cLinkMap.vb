Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Link-map entries pair a link data item with row and column offsets; gcMaxLinkMapEntryCount caps
''' the count at 9999.
''' </summary>
Friend Class cLinkMap

    Private Structure LinkMapEntryType
        Dim LinkDataItem As cLinkDataItem
        Dim RowOffset As Integer
        Dim ColOffset As Integer
    End Structure

    Private gLinkMap() As LinkMapEntryType
    Private gLinkMapEntryCount As Integer
    Private gHaveLinkMap As Boolean
    Private gDocDefnDataCol As Collection
    Private gSourceWks As Worksheet
    Private gSourceWkb As Workbook
    Private gSourceRowCount As Integer
    Private gSourceColCount As Integer
    Private gSourceCell As Range

    Private Const gcMaxLinkMapEntryCount As Integer = 9999

    ''' <summary>
    ''' Takes the link data of the linked cells in vSource, each with its offset from the top left
    ''' cell (at most gcMaxLinkMapEntryCount).
    ''' </summary>
    Friend Sub Load(vSource As Range)
        gSourceWks = vSource.Worksheet
        gSourceWkb = gSourceWks.Parent
        gSourceCell = vSource.Cells(1, 1)
        gSourceRowCount = vSource.Rows.Count
        gSourceColCount = vSource.Columns.Count
        gLinkMapEntryCount = 0
        Dim lCells = mStore.LinkedCells(gSourceWkb, vSource)
        ReDim gLinkMap(Math.Min(lCells.Count, gcMaxLinkMapEntryCount))
        For Each lCell In lCells
            If gLinkMapEntryCount = gcMaxLinkMapEntryCount Then Exit For
            gLinkMapEntryCount += 1
            gLinkMap(gLinkMapEntryCount).LinkDataItem = mStore.LinkDataForCell(lCell, False)
            gLinkMap(gLinkMapEntryCount).RowOffset = lCell.Row - vSource.Row
            gLinkMap(gLinkMapEntryCount).ColOffset = lCell.Column - vSource.Column
        Next
        gHaveLinkMap = True
    End Sub

    ''' <summary>
    ''' Gives the cells at the same offsets from vDestination's top left cell the link data taken;
    ''' with vMove the source cells lose theirs first.
    ''' </summary>
    Friend Sub Apply(vDestination As Range, vMove As Boolean)
        If Not gHaveLinkMap Then Exit Sub
        For i = 1 To gLinkMapEntryCount
            If vMove Then mStore.RemoveLinkDataForCell(gSourceCell.Offset(gLinkMap(i).RowOffset, gLinkMap(i).ColOffset))
        Next
        For i = 1 To gLinkMapEntryCount
            With gLinkMap(i)
                mStore.SetLinkDataForCell(vDestination.Cells(1, 1).Offset(.RowOffset, .ColOffset), .LinkDataItem.DocDefnIndexData & .LinkDataItem.LinkXMLEncrypted)
            End With
        Next
    End Sub

End Class
