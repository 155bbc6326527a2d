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
End Module
