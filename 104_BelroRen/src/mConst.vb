''' <summary>
''' Holds the add-in's shared constants: captions and names, online help module and topic keys, and
''' the setting names read through GetBasicSetting. It also holds default number formats, each with
''' four sections (positive, negative in parentheses, zero, text); the currency one uses "$", which
''' NumberFormatStringCurrency replaces with the style's sign. Prefix, delimiter and type tag join
''' into mStore's per-cell property names, such as prefix|type|Sheet!A1. LinkType mirrors the link
''' library's part types, so a stored integer maps straight back. In ShowLinkedItems, Undefined and
''' Workbook both cover the whole workbook.
''' </summary>
Module mConst

    Public Const dmCompany As String = "RalroMex"
    Public Const DMProductName As String = "SourceDocumentManager"
    Public Const dmProductFullName As String = dmCompany & " " & DMProductName
    Public Const dmProductCodeName As String = DMProductName
    Public Const dmXLAName As String = "BelreVoXLAddIn.fvm"
    Public Const dmPlainCaption As String = "BelreVo"

    Public Const dmR1C1Message As String = "This feature is not available in R1C1 mode. Please uncheck the 'R1C1 reference style' option on the 'General' tab with in Tools->Options."
    Public Const dmXLinkOnlineHelpModule As String = "external_linking"
    Public Const dmXLinkOnlineHelpTopicLIW As String = "excel_linked_item_wizard"
    Public Const dmXLinkOnlineHelpTopicOverview As String = "xlink_overview"
    Public Const dmRememberSourceFileInLIW As String = "RememberSourceFileInLIW"

    Public Const dmRegShowDMOpsOnXlinkMenu As String = "ShowDMOpsOnXlinkMenu"
    Public Const dmRegShowDMOpsOnXlinkMenuMAC As String = "ShowDMOpsOnXlinkMenuMAC"
    Public Const dmRegReplaceNativeExcelOps As String = "ReplaceNativeExcelOps"  'MVC-3344 renamed from CommandeerNativeExcelOps to ReplaceNativeExcelOps
    Public Const dmRegCheckForValidXLinkWkb As String = "CheckForValidXLinkWkb"
    Public Const dmRegEnableDMPasteOnEnter As String = "EnableDMPasteOnEnter"

  ' Number format default percision registry strings
  Public Const dmRegNFSGeneral As String = "NFSGeneral"
  Public Const dmRegNFSCurrency As String = "NFSCurrency"
  Public Const dmRegNFSMultiple As String = "NFSMultiple"
  Public Const dmRegNFSPercent As String = "NFSPercent"

  Public Const dmRegReplaceInsertCells As String = "ReplaceInsertCells"

  Public Const dmDefaultNFSGeneral = "#,##0.0_);(#,##0.0);#,##0.0_);@_)"
  Public Const dmDefaultNFSCurrency = "$#,##0.0_);($#,##0.0);$#,##0.0_);@_)"
  Public Const dmDefaultNFSMultiple = "0.0x_);(0.0x);0.0x_);@_)"
  Public Const dmDefaultNFSPercent = "0.0%_);(0.0%);0.0%_);@_)"

  Public Const dmXLDocPropTypeLinkedItem As String = "LnkdItm"
  Public Const dmXLDocPropTypeDocDefn As String = "DocDefn"

  Public Const dmDMDocPropPrefix As String = "_DM"
  Public Const dmDMDocPropDelim As String = "|"

  Enum dmLinkedItemWizardModeType
    Undefined
    Selection
    Sheet
    Workbook
  End Enum

  ''' <summary>
  ''' A linked part's kind as the link XML stores it (its T attribute): the link library's part types.
  ''' </summary>
  Enum LinkType
    Link = DMLinkLibB.iLinkedPart.LinkedPartType.Normal
    Context = DMLinkLibB.iLinkedPart.LinkedPartType.Context
  End Enum

  'Backup DM Ink/Paste Keywords
  Public Const dmBDM As String = "_bdm."
  Public Const dmEDM As String = ".edm"

End Module
