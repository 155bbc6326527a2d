Imports System.Xml.Linq
Imports Excel = Microsoft.Office.Interop.Excel
Module mStore

#Region "Constants"
   'used in application object WorkbookDataExists() (previously named InsertDoMeta())
   Private Const gcXLinkMetaWksName As String = "XLinkMeta"
   ''' <summary>
   ''' This is built from mConst constants, so editing those changes this prefix as well.
   ''' </summary>
   Private Const gcXLinkPrefix As String = dmDMDocPropPrefix & dmDMDocPropDelim & dmXLDocPropTypeLinkedItem 'e.g.,  _DM|LnkdItm
   Private Const gcMetaWksReady As String = "MetaWksReady"
   Private Const gcCheckedOldDocProps As String = "_DMCheckedOldDocProps"
   'used when exporting links in XL (DocDefnMgr code)
   Private Const gcDocDefnPtrLength As Int16 = 32
#End Region
    ''' <summary>
    ''' The link data stored for a cell: the workbook's document property _DM|LnkdItm|Sheet!A1,
    ''' whose value is the document definition's pointer followed by the encoded link XML. Nothing
    ''' when the cell has none (vCreate makes an empty one).
    ''' </summary>
    Friend Function LinkDataForCell(cell As Excel.Range, vCreate As Boolean) As cLinkDataItem
        Dim propName = gcXLinkPrefix & dmDMDocPropDelim & cell.Worksheet.Name & "!" & cell.Address(False, False)
        Dim props = cell.Worksheet.Parent.CustomDocumentProperties
        For Each prop In props
            If prop.Name = propName Then Return New cLinkDataItem(propName, CStr(prop.Value), gcDocDefnPtrLength)
        Next
        If Not vCreate Then Return Nothing
        props.Add(propName, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "")
        Return New cLinkDataItem(propName, "", gcDocDefnPtrLength)
    End Function

    ''' <summary>
    ''' Sets the cell's link data (the pointer and the link XML, as LinkDataForCell splits them).
    ''' </summary>
    Friend Sub SetLinkDataForCell(cell As Excel.Range, vValue As String)
        LinkDataForCell(cell, True)
        cell.Worksheet.Parent.CustomDocumentProperties(LinkDataPropName(cell)).Value = vValue
    End Sub

    ''' <summary>Sets the cell's link XML, keeping the pointer it has.</summary>
    Friend Sub SetLinkXMLForCell(cell As Excel.Range, vXML As String)
        SetLinkDataForCell(cell, LinkDataForCell(cell, True).DocDefnIndexData.PadRight(gcDocDefnPtrLength) & vXML)
    End Sub

    ''' <summary>Takes the cell's link data away; a cell without any is left as it is.</summary>
    Friend Sub RemoveLinkDataForCell(cell As Excel.Range)
        If LinkDataForCell(cell, False) Is Nothing Then Exit Sub
        cell.Worksheet.Parent.CustomDocumentProperties(LinkDataPropName(cell)).Delete()
    End Sub

    Private Function LinkDataPropName(cell As Excel.Range) As String
        Return gcXLinkPrefix & dmDMDocPropDelim & cell.Worksheet.Name & "!" & cell.Address(False, False)
    End Function

    ''' <summary>
    ''' Stores the cell's linked item: its full text and its parts, each with its source (the
    ''' Data/Itm/Prts/Prt/Src XML the link library reads back); the pointer is the first source's
    ''' document definition id.
    ''' </summary>
    Friend Sub StoreLinkedItem(cell As Excel.Range, vFullText As String, vParts As IEnumerable(Of DMLinkLibB.iLinkedPart))
        Dim lParts As New XElement("Prts")
        Dim lPtr As String = ""
        For Each lPart In vParts
            Dim lPrt As New XElement("Prt", New XAttribute("V", If(lPart.CurrentValue, "").ToString()), New XAttribute("I", lPart.Instance), New XAttribute("T", CInt(lPart.PartType)))
            If lPart.Source IsNot Nothing Then
                lPrt.Add(XElement.Parse(lPart.Source.EncryptedXML()).Element("Src"))
                If lPtr = "" AndAlso lPart.Source.DocDefn IsNot Nothing Then lPtr = If(lPart.Source.DocDefn.ID, "")
            End If
            lParts.Add(lPrt)
        Next
        Dim lXML As New XElement("Data", New XAttribute("vendor", "BelreVo"), New XElement("Itm", New XAttribute("Full", If(vFullText, "")), lParts))
        SetLinkDataForCell(cell, Left(lPtr, gcDocDefnPtrLength).PadRight(gcDocDefnPtrLength) & lXML.ToString(SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>
    ''' The cell's linked item read from its link data, tied to the cell; Nothing when it has none.
    ''' </summary>
    Friend Function LinkedItemForCell(cell As Excel.Range) As DMLinkLibB.iLinkedItem
        Dim lData = LinkDataForCell(cell, False)
        If lData Is Nothing OrElse lData.LinkXMLEncrypted = "" Then Return Nothing
        Dim lItem As New DMLinkLibB.iLinkedItem
        If Not lItem.LoadFromXMLStr(lData.LinkXMLEncrypted) Then Return Nothing
        lItem.AppLinkedItem = New iLinkedItemXL With {.XLRange = cell}
        Return lItem
    End Function

    ''' <summary>
    ''' The workbook's linked cells (those its link data names), in vWithin only when given; the
    ''' link data of a sheet that is gone is left out (vOrphans gets its property names).
    ''' </summary>
    Friend Function LinkedCells(wkb As Excel.Workbook, Optional vWithin As Excel.Range = Nothing, Optional vOrphans As List(Of String) = Nothing) As List(Of Excel.Range)
        Dim lCells As New List(Of Excel.Range)
        Dim lPrefix = gcXLinkPrefix & dmDMDocPropDelim
        For Each prop In wkb.CustomDocumentProperties
            Dim lName As String = prop.Name
            If Not lName.StartsWith(lPrefix, StringComparison.Ordinal) Then Continue For
            Dim lRef = lName.Substring(lPrefix.Length)
            Dim lSheet As Excel.Worksheet = Nothing
            For Each wks As Excel.Worksheet In wkb.Worksheets
                If wks.Name = lRef.Substring(0, Math.Max(0, lRef.LastIndexOf("!"))) Then lSheet = wks
            Next
            If lSheet Is Nothing Then
                If vOrphans IsNot Nothing Then vOrphans.Add(lName)
                Continue For
            End If
            Dim lCell As Excel.Range = lSheet.Range(lRef.Substring(lRef.LastIndexOf("!") + 1))
            If vWithin IsNot Nothing Then
                If lSheet.Name <> vWithin.Worksheet.Name OrElse lCell.Row < vWithin.Row OrElse lCell.Row >= vWithin.Row + vWithin.Rows.Count _
                   OrElse lCell.Column < vWithin.Column OrElse lCell.Column >= vWithin.Column + vWithin.Columns.Count Then Continue For
            End If
            lCells.Add(lCell)
        Next
        Return lCells
    End Function

    ''' <summary>
    ''' Removes the link data that no longer belongs to a cell: that of sheets that are gone and of
    ''' cells left empty. Returns how many entries went.
    ''' </summary>
    Friend Function CleanUpLinkingMetaData(wkb As Excel.Workbook) As Integer
        Dim lOrphans As New List(Of String)
        For Each lCell In LinkedCells(wkb, Nothing, lOrphans)
            If CStr(lCell.Formula) = "" Then lOrphans.Add(LinkDataPropName(lCell))
        Next
        For Each lName In lOrphans
            wkb.CustomDocumentProperties(lName).Delete()
        Next
        Return lOrphans.Count
    End Function
End Module
