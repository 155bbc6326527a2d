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


End Module
