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

    Private Const gcMaxLinkMapEntryCount As Integer = 9999


End Class
