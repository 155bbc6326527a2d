Option Strict Off
Option Explicit On

Imports DMUtilities.DMStrings
Imports Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word

Module mConst

    ' ***************************************************************************************** 
    ' These constants are also used in RalroMex Add-ins for PowerPoint, Word, and Excel.
    ' (Duplicated here rather than exposed via OCXs or DLLs to avoids errors during updating.)
    ' When updating, ENSURE THAT IDENTICAL CONSTANTS HAVE THE SAME VALUE IN ALL PROJECTS.
    ' ***************************************************************************************** 

    ' Product info.
    Public Const dmProductName As String = "PresLink"
    Public Const dmCompany As String = "RalroMex"
    Public Const dmProductFullName As String = "RalroMex PresLink"
    Public Const dmProductCodeNamesCommon As String = "Common"

    ' Product ID used by DMEngine to update Product. CASE MUST MATCH, or not updated during login!
    ' VARIOUS REFERENCES ---
    ' 5CF09AC8-C185-4150-834F-4393ACE3FED1 (Was RalroMex XL, Word, Outlook, PowerPoint)
    ' 7FA8C444-6DCB-4BA1-A462-658247CDC883
    ' E9429C61-2486-450F-9E95-6AE12E56165A (RalroMex PowerPoint beta)
    ' 719B07C3-B0B9-4E55-B71E-537D6ED4407E (PresLink - After moving XL + PPT apart)
    Public Const dmClientProdID As String = "719B07C3-B0B9-4E55-B71E-537D6ED4407E"

    Public Const dmDefMenuTitle As String = "&PresLink"

    ' Date constants.
    Public Const dmBuildMonth As Short = 6
    Public Const dmBuildDay As Short = 18
    Public Const dmBuildYear As Short = 2007

    Public Const dmExpirationMonth As Short = 1
    Public Const dmExpirationDay As Short = 31
    Public Const dmExpirationYear As Short = 2009

    Public Const dmTrialPeriod As Integer = 60
    Public Const dmUpdateInterval As Integer = 30

    ' Web Help location info.
    ' IMPORTANT!!! Any updates to the below must be mirrored in XL Preferences class as well.
    Public Const dmWordOnlineHelpModule As String = "presentation_linking"

    Public Const dmWordOnlineHelpTopicLIW As String = "word_linked_item_wizard"
    Public Const dmWordOnlineHelpTopicSettings As String = "word_user_settings"
    Public Const dmWordOnlineHelpTopicOverview As String = "preslink_overview_word"

    ' Usermode constants.
    Public Const dmNoColor As Integer = -2
    Public Const dmNoColorColor As Integer = 15658729

    ' Ribbon color menu names.
    Public Const dmColorTextMenuName As String = "Text Color"
    Public Const dmColorFillMenuName As String = "Fill Color"
    Public Const dmColorBorderMenuName As String = "Border Color"

    ' Related Excel and PowerPoint product/addin names. KEEP UPDATED AS APPROPRIATE.
    Public Const dmProductCodeNamesPresLinkXL As String = "PresLink"

    ' Template folder names.
    Public Const dmFolderDefaultTemplate As String = "Default Template"

    ' Intermediary Excel workbook for use in PasteFromXL routine. Created only on-the-fly.
    Public Const dmFileTempXLS As String = "Temp.xlsx"

    ' Standard colors file.
    Public Const dmFileStandardColorsXML As String = "StdColors.xml"

    ' ActivePres and ActiveChart tag, dmShapeTags.
    Public Const dmTagPPTSource As String = "DMSoftTag" ' Shape tags - used for source info
    Public Const dmTagPPTSourceFlexible As String = "DMSoftTagFlexible" ' Shape tags - used for general info
    Public Const dmTagPPTTextLinks As String = "DMTextLinks"

    Public Const dmTagWordUID As String = "DMID"                ' Word shape custom XML schema ID
    Public Const dmTagWordUIDFlex As String = "FLEX"            ' Word shape custom XML schema ID for flexible/resizeable pictures
    Public Const dmTagWordAdjustRange As String = "DMAR"        ' Store image adjust range for pics @ Word 2003
    Public Const dmTagWordSkipRule As String = "DMSR"           ' Store skip rule for Word table outlines
    Public Const dmTagWordRotationDegrees As String = "DMRD"    ' Store shape rotation setting
    Public Const dmTagWordOrigBorderColor As String = "DMBC"    ' Store original Word table border properties for some tables
    Public Const dmTagWordOrigBorderStyle As String = "DMBS"    ' Store original Word table border properties for some tables
    Public Const dmTagWordOrigBorderWidth As String = "DMBW"    ' Store original Word table border properties for some tables
    Public Const dmTagWordOrigBorderVis As String = "DMBV"      ' Store original Word table border properties for some tables
    Public Const dmTagWordOrigBorderShared As String = "DMB"    ' Store original Word table border properties for some tables

    ' Static string used by HyperLinkExcelRange procedure.
    Public Const dmDashReplace As String = "_N_"

    ' Word template constants for IsTemplateForPPT().
    Public Const dmDocForPPT As String = "ForPPT"

    Public Const dmBorderPropSuffix As String = "_BRD"
    Public Const dmBorderSideDelim As String = ","
    Public Const dmBorderGroupDelim As String = "|"

    ' Registry key entries. Note: Make sure that the Registry section
    ' of the Notebook is updated (or at least checked) if/when keys are added.
    Public Const dmRegAltCaption As String = "AltCaption"
    Public Const dmRegSuffixMAC As String = "MAC"
    Public Const dmRegLockTemplateChoiceNonAdmin As String = "LT"
    Public Const dmRegBlackFonts As String = "BlackFonts"
    Public Const dmRegBlackFontsMAC As String = "BlackFontsMAC"
    Public Const dmRegPictureFontColorMAC As String = "PictureFontColorMAC"
    Public Const dmRegPictureBackColor As String = "PictureBackColor"
    Public Const dmRegPictureBackColorMAC As String = "PictureBackColorMAC"
    Public Const dmRegPictureBorderColor As String = "PictureBorderColor"
    Public Const dmRegPictureBorderColorMAC As String = "PictureBorderColorMAC"
    Public Const dmRegNoLinkedChartZoom As String = "NoLinkedChartZoom"
    Public Const dmRegRemoveOSBorder As String = "RemoveOSBorder"
    Public Const dmRegRemoveOSBorderMAC As String = "RemoveOSBorderMAC"
    Public Const dmRegEmbeddedAsDefault As String = "EmbeddedAsDefault"
    Public Const dmRegEmbeddedAsDefaultMAC As String = "EmbeddedAsDefaultMAC"
    Public Const dmRegPosnTopByMidpoint As String = "TopByMidpoint"
    Public Const dmRegPosnTopOffset As String = "TopOffset"
    Public Const dmRegPosnLeftByMidpoint As String = "LeftByMidpoint"
    Public Const dmRegPosnLeftOffset As String = "LeftOffset"
    Public Const dmRegDefConformSizes As String = "ConformSizes"
    Public Const dmRegDefConformFormats As String = "ConformFormats"
    Public Const dmRegDefInsertIfMissing As String = "InsertIfMissing"
    Public Const dmRegDefDeleteExtras As String = "DeleteExtras"
    Public Const dmRegGridTolerance As String = "GridTolerance"
    Public Const dmRegTakeShapePics As String = "TakeShapePics"
    Public Const dmRegDefMenuTitle As String = "DefMenuTitle"
    Public Const dmRegMenuTitle As String = "MenuTitle"
    Public Const dmRegCheckForRegistryUpdates As String = "RU"
    Public Const dmRegCheckForGlobalUpdates As String = "GU"
    Public Const dmRegCheckForTemplateUpdates As String = "TU"
    Public Const dmRegCopyImages As String = "CopyImages"
    Public Const dmRegLastUpdate As String = "LastUpdate"
    Public Const dmRegTempParam As String = "TempParam"
    Public Const dmRegTablesImgWriter As String = "TablesImgWriter"
    Public Const dmRegTablesImgWriterMAC As String = "TablesImgWriterMAC"
    Public Const dmRegChartsImgWriter As String = "ChartsImgWriter"
    Public Const dmRegChartsImgWriterMAC As String = "ChartsImgWriterMAC"
    Public Const dmRegCopyWithXLPrinter As String = "CopyWithXLPrinter"
    Public Const dmRegCopyWithXLPrinterMAC As String = "CopyWithXLPrinterMAC"
    Public Const dmRegCopyWithXLChartPrinter As String = "CopyWithXLChartPrinter"
    Public Const dmRegCopyWithXLChartPrinterMAC As String = "CopyWithXLChartPrinterMAC"
    Public Const dmRegResizeImportToWordPL As String = "ResizeImportToWordPL"
    Public Const dmRegResizeEditToWordPL As String = "ResizeEditToWordPL"
    Public Const dmRegResizeUpdateToWordPL As String = "ResizeUpdateToWordPL"
    Public Const dmRegResizeBySize As String = "ResizeBySize"
    Public Const dmRegResizeBySizeWidthOnly As String = "ResizeBySizeWidthOnly"
    Public Const dmRegResizeBySizeWidthOnlyMAC As String = "ResizeBySizeWidthOnlyMAC"
    Public Const dmRegResizeImportToWordPLMAC As String = "ResizeImportToWordPLMAC"
    Public Const dmRegResizeEditToWordPLMAC As String = "ResizeEditToWordPLMAC"
    Public Const dmRegResizeUpdateToWordPLMAC As String = "ResizeUpdateToWordPLMAC"
    Public Const dmRegResizeBySizeMAC As String = "ResizeBySizeMAC"
    Public Const dmRegOKBitmap As String = "OKBitmap"
    Public Const dmRegOKBitmapMAC As String = "OKBitmapMAC"
    Public Const dmRegLockNonAdminOKBitmap As String = "LockOKBitmap"
    Public Const dmRegProhibitXLRanges As String = "ProhibitXLRanges"
    Public Const dmRegProhibitSayOKBitmap As String = "ProhibitSayOKBitmap"
    Public Const dmRegProhibitSayOKXLScreen As String = "ProhibitSayOKXLScreen"
    Public Const dmRegProhibitChartObjects As String = "ProhibitChartObjects"
    Public Const dmRegProhibitNonPictures As String = "ProhibitNonPictures"
    Public Const dmRegProhibitWordEmbXLS As String = "ProhibitWordEmbXLS"
    Public Const dmRegProhibitWordEmbXLC As String = "ProhibitWordEmbXLC"
    Public Const dmRegProhibitWordMSGraph As String = "ProhibitWordMSGraph"
    Public Const dmRegHideXLCust As String = "HideXLCust"
    Public Const dmRegHidePPTImport As String = "HidePPTImport"
    Public Const dmRegHideNewXLS As String = "HideNewXLS"
    Public Const dmRegHideXLSettings As String = "HideXLSettings"
    Public Const dmRegHideApplyStdXLC As String = "HideApplyStdXLC"
    Public Const dmRegHideHighlightLinks As String = "HideHighlightLinks"
    Public Const dmRegHighlightLinksEventsOn As String = "HighlightLinksEventsOn"
    Public Const dmRegWarnedOnHighlightLinks As String = "WarnedOnHighlightLinks"
    Public Const dmRegHideWordSettings As String = "HideWordSettings"
    Public Const dmRegWordTableBlack As String = "WordTableBlack"
    Public Const dmRegWordMergeMerge As String = "WordMergeMerge"
    Public Const dmRegWordMergeExtend As String = "WordMergeExtend"
    Public Const dmRegWordTableBlackMAC As String = "WordTableBlackMAC"
    Public Const dmRegWordMergeMergeMAC As String = "WordMergeMergeMAC"
    Public Const dmRegWordMergeExtendMAC As String = "WordMergeExtendMAC"
    Public Const dmRegTableComment As String = "TableComment"
    Public Const dmRegTableCommentMAC As String = "TableCommentMAC"
    Public Const dmRegTableStripFormats As String = "TableStripFormats"
    Public Const dmRegTableStripFormatsMAC As String = "TableStripFormatsMAC"
    Public Const dmRegTableStripSpaces As String = "TableStripSpaces"
    Public Const dmRegTableStripSpacesMAC As String = "TableStripSpacesMAC"
    Public Const dmRegTableKillBlanks As String = "TableKillBlanks"
    Public Const dmRegTableKillBlanksMAC As String = "TableKillBlanksMAC"
    Public Const dmRegTableKillBlankRows As String = "TableKillBlankRows"
    Public Const dmRegTableKillBlankRowsMAC As String = "TableKillBlankRowsMAC"
    Public Const dmRegTableKillBlankCols As String = "TableKillBlankCols"
    Public Const dmRegTableKillBlankColsMAC As String = "TableKillBlankColsMAC"
    Public Const dmRegTableReinsertTabs As String = "TableReinsertTabs"
    Public Const dmRegTableReinsertTabsMAC As String = "TableReinsertTabsMAC"
    Public Const dmRegTableNoPadding As String = "TableNoPadding"
    Public Const dmRegTableNoPaddingMAC As String = "TableNoPaddingMAC"
    Public Const dmRegTableAutoResize As String = "TableAutoResize"
    Public Const dmRegTableAutoResizeMAC As String = "TableAutoResizeMAC"
    Public Const dmRegTableFontNormal As String = "TableFontNormal"
    Public Const dmRegTableFontNormalMAC As String = "TableFontNormalMAC"
    Public Const dmRegShowDocPropCleanup As String = "ShowDocPropCleanup"
    Public Const dmRegTableLeftAlign As String = "TableLeftAlign"
    Public Const dmRegTableLeftAlignMAC As String = "TableLeftAlignMAC"
    Public Const dmRegTableAutoHeight As String = "TableAutoHeight"
    Public Const dmRegTableAutoHeightMAC As String = "TableAutoHeightMAC"
    Public Const dmRegHideTextChecker As String = "HideTextChecker"
    Public Const dmRegHideTableProps As String = "HideTableProps"
    Public Const dmRegHideRotateShape As String = "HideRotateShape"
    Public Const dmRegHideScaleShape As String = "HideScaleShape"
    Public Const dmRegWordResizeImportXLS As String = "WordResizeImportXLS"
    Public Const dmRegWordResizeImportXLC As String = "WordResizeImportXLC"
    Public Const dmRegWordResizeImportPPT As String = "WordResizeImportPPT"
    Public Const dmRegWordResizeEditXLS As String = "WordResizeEditXLS"
    Public Const dmRegWordResizeEditXLC As String = "WordResizeEditXLC"
    Public Const dmRegWordResizeEditPPT As String = "WordResizeEditPPT"
    Public Const dmRegWordResizeUpdateXLS As String = "WordResizeUpdateXLS"
    Public Const dmRegWordResizeUpdateXLC As String = "WordResizeUpdateXLC"
    Public Const dmRegWordResizeUpdatePPT As String = "WordResizeUpdatePPT"
    Public Const dmRegWordResizeImportXLSMAC As String = "WordResizeImportXLSMAC"
    Public Const dmRegWordResizeImportXLCMAC As String = "WordResizeImportXLCMAC"
    Public Const dmRegWordResizeImportPPTMAC As String = "WordResizeImportPPTMAC"
    Public Const dmRegWordResizeEditXLSMAC As String = "WordResizeEditXLSMAC"
    Public Const dmRegWordResizeEditXLCMAC As String = "WordResizeEditXLCMAC"
    Public Const dmRegWordResizeEditPPTMAC As String = "WordResizeEditPPTMAC"
    Public Const dmRegWordResizeUpdateXLSMAC As String = "WordResizeUpdateXLSMAC"
    Public Const dmRegWordResizeUpdateXLCMAC As String = "WordResizeUpdateXLCMAC"
    Public Const dmRegWordResizeUpdatePPTMAC As String = "WordResizeUpdatePPTMAC"
    Public Const dmRegWordRecropImportXLS As String = "WordRecropImportXLS"
    Public Const dmRegWordRecropImportXLC As String = "WordRecropImportXLC"
    Public Const dmRegWordRecropImportPPT As String = "WordRecropImportPPT"
    Public Const dmRegWordRecropEditXLS As String = "WordRecropEditXLS"
    Public Const dmRegWordRecropEditXLC As String = "WordRecropEditXLC"
    Public Const dmRegWordRecropEditPPT As String = "WordRecropEditPPT"
    Public Const dmRegWordRecropUpdateXLS As String = "WordRecropUpdateXLS"
    Public Const dmRegWordRecropUpdateXLC As String = "WordRecropUpdateXLC"
    Public Const dmRegWordRecropUpdatePPT As String = "WordRecropUpdatePPT"
    Public Const dmRegWordRecropImportXLSMAC As String = "WordRecropImportXLSMAC"
    Public Const dmRegWordRecropImportXLCMAC As String = "WordRecropImportXLCMAC"
    Public Const dmRegWordRecropImportPPTMAC As String = "WordRecropImportPPTMAC"
    Public Const dmRegWordRecropEditXLSMAC As String = "WordRecropEditXLSMAC"
    Public Const dmRegWordRecropEditXLCMAC As String = "WordRecropEditXLCMAC"
    Public Const dmRegWordRecropEditPPTMAC As String = "WordRecropEditPPTMAC"
    Public Const dmRegWordRecropUpdateXLSMAC As String = "WordRecropUpdateXLSMAC"
    Public Const dmRegWordRecropUpdateXLCMAC As String = "WordRecropUpdateXLCMAC"
    Public Const dmRegWordRecropUpdatePPTMAC As String = "WordRecropUpdatePPTMAC"
    Public Const dmRegPromptTrackChanges As String = "PromptTrackChanges"
    Public Const dmRegWordPageConstrains As String = "PageConstrains"
    Public Const dmRegWordPageConstrainsMAC As String = "PageConstrainsMAC"
    Public Const dmRegScaleUpToFit As String = "ScaleUpToFit"
    Public Const dmRegScaleUpToFitMAC As String = "ScaleUpToFitMAC"
    Public Const dmRegBuildTableWarning As String = "BuildTableWarning"
    Public Const dmRegDontWarnAboutBuildTable As String = "DontWarnAboutBuildTable"
    Public Const dmRegNoDMOpenEvent As String = "NoDMOpenEvent"
    Public Const dmRegNoDMSaveEvent As String = "NoDMSaveEvent2"
    Public Const dmRegNoDMSaveEventMAC As String = "NoDMSaveEventMAC2"
    Public Const dmRegNoDMSaveAsEvent As String = "NoDMSaveAsEvent2"
    Public Const dmRegNoDMPrintEvent As String = "NoDMPrintEvent"
    Public Const dmRegNoDMCutEvent As String = "NoDMCutEvent"
    Public Const dmRegNoDMCopyEvent As String = "NoDMCopyEvent"
    Public Const dmRegNoDMPasteEvent As String = "NoDMPasteEvent"
    Public Const dmRegOnDMOpen1 As String = "OnDMOpen1"
    Public Const dmRegOnDMOpen2 As String = "OnDMOpen2"
    Public Const dmRegOnDMOpen3 As String = "OnDMOpen3"
    Public Const dmRegOnDMOpen4 As String = "OnDMOpen4"
    Public Const dmRegOnDMSave1 As String = "OnDMSave1"
    Public Const dmRegOnDMSave2 As String = "OnDMSave2"
    Public Const dmRegOnDMSave3 As String = "OnDMSave3"
    Public Const dmRegOnDMSave4 As String = "OnDMSave4"
    Public Const dmRegOnDMSaveAs1 As String = "OnDMSaveAs1"
    Public Const dmRegOnDMSaveAs2 As String = "OnDMSaveAs2"
    Public Const dmRegOnDMSaveAs3 As String = "OnDMSaveAs3"
    Public Const dmRegOnDMSaveAs4 As String = "OnDMSaveAs4"
    Public Const dmRegOnDMPrint1 As String = "OnDMPrint1"
    Public Const dmRegOnDMPrint2 As String = "OnDMPrint2"
    Public Const dmRegOnDMPrint3 As String = "OnDMPrint3"
    Public Const dmRegOnDMPrint4 As String = "OnDMPrint4"
    Public Const dmRegOnDMCut1 As String = "OnDMCut1"
    Public Const dmRegOnDMCut2 As String = "OnDMCut2"
    Public Const dmRegOnDMCut3 As String = "OnDMCut3"
    Public Const dmRegOnDMCut4 As String = "OnDMCut4"
    Public Const dmRegOnDMCopy1 As String = "OnDMCopy1"
    Public Const dmRegOnDMCopy2 As String = "OnDMCopy2"
    Public Const dmRegOnDMCopy3 As String = "OnDMCopy3"
    Public Const dmRegOnDMCopy4 As String = "OnDMCopy4"
    Public Const dmRegOnDMPaste1 As String = "OnDMPaste1"
    Public Const dmRegOnDMPaste2 As String = "OnDMPaste2"
    Public Const dmRegOnDMPaste3 As String = "OnDMPaste3"
    Public Const dmRegOnDMPaste4 As String = "OnDMPaste4"
    Public Const dmRegSuppressOpen As String = "SuppressOpen"
    Public Const dmRegSuppressSave As String = "SuppressSave"
    Public Const dmRegSuppressSaveAs As String = "SuppressSaveAs"
    Public Const dmRegSuppressPrint As String = "SuppressPrint"
    Public Const dmRegSuppressCut As String = "SuppressCut"
    Public Const dmRegSuppressCopy As String = "SuppressCopy"
    Public Const dmRegSuppressPaste As String = "SuppressPaste"
    Public Const dmRegDisableDMCopyPaste As String = "DisableDMCopyPaste"
    Public Const dmRegDisableDMCopyPasteMAC As String = "DisableDMCopyPasteMAC"
    Public Const dmRegBmkWSExceptions As String = "BmkWSExceptions"
    Public Const dmRegBmkWSExceptionsMAC As String = "BmkWSExceptionsMAC"
    Public Const dmRegWordTableClearFillColor As String = "WordTableClearFillColor"
    Public Const dmRegWordTableClearFillColorMAC As String = "WordTableClearFillColorMAC"
    Public Const dmRegPreserveNumberFormatting As String = "PreserveNumberFormatting"
    Public Const dmRegPreserveNumberFormattingMAC As String = "PreserveNumberFormattingMAC"
    Public Const dmRegPreserveDecimalPadding As String = "PreserveDecimalPadding"
    Public Const dmRegPreserveDecimalPaddingMAC As String = "PreserveDecimalPaddingMAC"
    Public Const dmRegPreserveCurrencyFormats As String = "PreserveCurrencyFormats"
    Public Const dmRegPreserveCurrencyFormatsMAC As String = "PreserveCurrencyFormatsMAC"
    Public Const dmRegPreserveMultipleFormats As String = "PreserveMultipleFormats"
    Public Const dmRegPreserveMultipleFormatsMAC As String = "PreserveMultipleFormatsMAC"
    Public Const dmRegPreservePercentFormats As String = "PreservePercentFormats"
    Public Const dmRegPreservePercentFormatsMAC As String = "PreservePercentFormatsMAC"
    Public Const dmRegTreatEnDashesAsZeros As String = "TreatEnDashesAsZeros"
    Public Const dmRegTreatEnDashesAsZerosMAC As String = "TreatEnDashesAsZerosMAC"
    Public Const dmRegUseParensForNegative As String = "UseParensForNegative"
    Public Const dmRegUseParensForNegativeMAC As String = "UseParensForNegativeMAC"
    Public Const dmRegTableUpdateCaseInsensitive As String = "TableUpdateCaseInsensitive"
    Public Const dmRegTableUpdateCaseInsensitiveMAC As String = "TableUpdateCaseInsensitiveMAC"
    Public Const dmRegFormatTable As String = "FormatTable"
    Public Const dmRegFormatTableMac As String = "FormatTableMAC"
    Public Const dmRegInsertExhibitInfo As String = "InsertExhibitInfo"
    Public Const dmRegInsertExhibitInfoMac As String = "InsertExhibitInfoMAC"
    Public Const dmRegHighlightLeftEdgeOnly As String = "HighlightLeftOnly"
    Public Const dmRegHighlightLeftEdgeOnlyMAC As String = "HighlightLeftOnlyMAC"
    Public Const dmRegApplyFontFormatting As String = "ApplyFontFormatting"
    Public Const dmRegApplyFontFormattingMAC As String = "ApplyFontFormattingMAC"
    Public Const dmRegApplyParagraphAlignment As String = "ApplyParagraphAlignment"
    Public Const dmRegApplyParagraphAlignmentMAC As String = "ApplyParagraphAlignmentMAC"
    Public Const dmRegWordTableStdThresh As String = "NumColsLargeTableStd"
    Public Const dmRegWordTableStdThreshMAC As String = "NumColsLargeTableStdMAC"
    Public Const dmRegWordTableTwoColThresh As String = "NumColsLargeTableTwoCol"
    Public Const dmRegWordTableTwoColThreshMAC As String = "NumColsLargeTableTwoColMAC"
    Public Const dmRegWordTableLandThresh As String = "NumColsLargeTableLand"
    Public Const dmRegWordTableLandThreshMAC As String = "NumColsLargeTableLandMAC"
    Public Const dmRegWordTableStdLargeWidth As String = "FirstColWidthLargeStd"
    Public Const dmRegWordTableStdLargeWidthMAC As String = "FirstColWidthLargeStdMAC"
    Public Const dmRegWordTableTwoColLargeWidth As String = "FirstColWidthLargeTwoCol"
    Public Const dmRegWordTableTwoColLargeWidthMAC As String = "FirstColWidthLargeTwoColMAC"
    Public Const dmRegWordTableLandLargeWidth As String = "FirstColWidthLargeLand"
    Public Const dmRegWordTableLandLargeWidthMAC As String = "FirstColWidthLargeLandMAC"
    Public Const dmRegWordTableStdRegWidth As String = "FirstColWidthRegStd"
    Public Const dmRegWordTableStdRegWidthMAC As String = "FirstColWidthRegStdMAC"
    Public Const dmRegWordTableTwoColRegWidth As String = "FirstColWidthRegTwoCol"
    Public Const dmRegWordTableTwoColRegWidthMAC As String = "FirstColWidthRegTwoColMAC"
    Public Const dmRegWordTableLandRegWidth As String = "FirstColWidthRegLand"
    Public Const dmRegWordTableLandRegWidthMAC As String = "FirstColWidthRegLandMAC"
    Public Const dmRegLargeTablePadding As String = "LargeTablePadding"
    Public Const dmRegLargeTablePaddingMac As String = "LargeTablePaddingMAC"
    Public Const dmRegLargeTableVertPadding As String = "LargeTableVertPadding"
    Public Const dmRegLargeTableVertPaddingMac As String = "LargeTableVertPaddingMAC"
    Public Const dmRegLargeTableHeaderRowHeight As String = "LargeTableHeaderRowHeight"
    Public Const dmRegLargeTableHeaderRowHeightMac As String = "LargeTableHeaderRowHeightMAC"
    Public Const dmRegLargeTableBodyRowHeight As String = "LargeTableBodyRowHeight"
    Public Const dmRegLargeTableBodyRowHeightMac As String = "LargeTableBodyRowHeightMAC"
    Public Const dmRegLargeTableFont As String = "LargeTableFont"
    Public Const dmRegLargeTableFontMac As String = "LargeTableFontMAC"
    Public Const dmRegLargeTableFontSize As String = "LargeTableFontSize"
    Public Const dmRegLargeTableFontSizeMac As String = "LargeTableFontSizeMAC"
    Public Const dmRegLargeTableFontBold As String = "LargeTableFontBold"
    Public Const dmRegLargeTableFontBoldMac As String = "LargeTableFontBoldMAC"
    Public Const dmRegLargeTableFontItalics As String = "LargeTableFontItalics"
    Public Const dmRegLargeTableFontItalicsMac As String = "LargeTableFontItalicsMAC"
    Public Const dmRegLargeTableHeaderFontSize As String = "LargeTableHeaderFontSize"
    Public Const dmRegLargeTableHeaderFontSizeMac As String = "LargeTableHeaderFontSizeMAC"
    Public Const dmRegTabbedTableHeaderRowHeight As String = "TabbedTableHeaderRowHeight"
    Public Const dmRegTabbedTableHeaderRowHeightMac As String = "TabbedTableHeaderRowHeightMAC"
    Public Const dmRegTabbedTableBodyRowHeight As String = "TabbedTableBodyRowHeight"
    Public Const dmRegTabbedTableBodyRowHeightMac As String = "TabbedTableBodyRowHeightMAC"
    Public Const dmRegTabbedTableFont As String = "TabbedTableFont"
    Public Const dmRegTabbedTableFontMac As String = "TabbedTableFontMAC"
    Public Const dmRegTabbedTableFontSize As String = "TabbedTableFontSize"
    Public Const dmRegTabbedTableFontSizeMac As String = "TabbedTableFontSizeMAC"
    Public Const dmRegTabbedTableFontBold As String = "TabbedTableFontBold"
    Public Const dmRegTabbedTableFontBoldMac As String = "TabbedTableFontBoldMAC"
    Public Const dmRegTabbedTableFontItalics As String = "TabbedTableFontItalics"
    Public Const dmRegTabbedTableFontItalicsMac As String = "TabbedTableFontItalicsMAC"
    Public Const dmRegTabbedTableHeaderFontSize As String = "TabbedTableHeaderFontSize"
    Public Const dmRegTabbedTableHeaderFontSizeMac As String = "TabbedTableHeaderFontSizeMAC"
    Public Const dmRegFenrotixExhibit As String = "FenrotixExhibit"
    Public Const dmRegExtendDocProps As String = "ExtendDocProps"
    Public Const dmRegMaxPropsStreamSize As String = "MaxPropsStreamSize"
    Public Const dmRegKeepWithNext As String = "KeepWithNext"
    Public Const dmRegKeepWithNextMac As String = "KeepWithNextMac"
    Public Const dmRegNormalTablePadding As String = "NormalTablePadding"
    Public Const dmRegNormalTablePaddingMac As String = "NormalTablePaddingMAC"
    Public Const dmRegNormalTableVertPadding As String = "NormalTableVertPadding"
    Public Const dmRegNormalTableVertPaddingMac As String = "NormalTableVertPaddingMAC"
    Public Const dmRegNormalTableHeaderRowHeight As String = "NormalTableHeaderRowHeight"
    Public Const dmRegNormalTableHeaderRowHeightMac As String = "NormalTableHeaderRowHeightMAC"
    Public Const dmRegNormalTableBodyRowHeight As String = "NormalTableBodyRowHeight"
    Public Const dmRegNormalTableBodyRowHeightMac As String = "NormalTableBodyRowHeightMAC"
    Public Const dmRegNormalTableFont As String = "NormalTableFont"
    Public Const dmRegNormalTableFontMac As String = "NormalTableFontMAC"
    Public Const dmRegNormalTableFontSize As String = "NormalTableFontSize"
    Public Const dmRegNormalTableFontSizeMac As String = "NormalTableFontSizeMAC"
    Public Const dmRegNormalTableFontBold As String = "NormalTableFontBold"
    Public Const dmRegNormalTableFontBoldMac As String = "NormalTableFontBoldMAC"
    Public Const dmRegNormalTableFontItalics As String = "NormalTableFontItalics"
    Public Const dmRegNormalTableFontItalicsMac As String = "NormalTableFontItalicsMAC"
    Public Const dmRegNormalTableHeaderFontSize As String = "NormalTableHeaderFontSize"
    Public Const dmRegNormalTableHeaderFontSizeMac As String = "NormalTableHeaderFontSizeMAC"
    Public Const dmRegUnderlineAllHeaderCells As String = "UnderlineAllHeaderCells"
    Public Const dmRegUnderlineAllHeaderCellsMAC As String = "UnderlineAllHeaderCellsMAC"
    Public Const dmRegCustomFormatting As String = "CustomFormatting"
    Public Const dmRegCustomFormattingMAC As String = "CustomFormattingMAC"
    Public Const dmRegCustomFormattingMacro As String = "CustomFormattingMacro"
    Public Const dmRegCustomFormattingMacroMAC As String = "CustomFormattingMacroMAC"
    Public Const dmRegAsianNormalTableFontMAC As String = "AsianNormalTableFontMac"
    Public Const dmRegAsianNormalTableFont As String = "AsianNormalTableFont"
    Public Const dmRegAsianLargeTableFontMAC As String = "AsianLargeTableFontMAC"
    Public Const dmRegAsianLargeTableFont As String = "AsianLargeTableFont"
    Public Const dmRegAsianTabbedTableFontMAC As String = "AsianTabbedTableFontMAC"
    Public Const dmRegAsianTabbedTableFont As String = "AsianTabbedTableFont"
    Public Const dmRegJapaneseFontsHex As String = "JapaneseFontsHex"
    Public Const dmRegJapaneseFontsHexMAC As String = "JapaneseFontsHexMAC"
    Public Const dmRegWordTableMovePercent As String = "MovePercent"
    Public Const dmRegWordTableMovePercentMAC As String = "MovePercentMAC"
    Public Const dmRegWordTableRemoveSymbolInCol As String = "RemoveSymbolInCol"
    Public Const dmRegWordTableRemoveSymbolInColMAC As String = "RemoveSymbolInColMAC"
    Public Const dmRegShowAutoFitFirstCol As String = "ShowAutoFitText"
    Public Const dmRegBreakOutImportMenus As String = "BreakOutImportMenus"
    Public Const dmRegHideQuickXLImport As String = "HideQuickXLImport"
    Public Const dmRegHideWordTables As String = "HideWordTables"
    Public Const dmRegHideTabbedTables As String = "HideTabbedTables"
    Public Const dmRegHideImportTableAsPicture As String = "HideImportTableAsPicture"
    Public Const dmRegHideImportChartAsPicture As String = "HideImportChartAsPicture"
    Public Const dmRegHideImportCellAsText As String = "HideImportCellAsText"
    Public Const dmRegHideAutoFormatTable As String = "HideAutoFormatTable"
    Public Const dmRegHideResizeTableFirstCol As String = "HideResizeTableFirstCol"
    Public Const dmRegQuickXLImportCaption As String = "QuickXLImportCaption"
    Public Const dmRegBuildWordTableCaption As String = "BuildWordTableCaption"
    Public Const dmRegImportTableAsPictureCaption As String = "ImportTableAsPictureCaption"
    Public Const dmRegImportTableAsWordTableCaption As String = "ImportTableAsWordTableCaption"
    Public Const dmRegImportTableAsTabbedTableCaption As String = "ImportTableAsTabbedTableCaption"
    Public Const dmRegImportChartAsPictureCaption As String = "ImportChartAsPictureCaption"
    Public Const dmRegImportCellAsTextCaption As String = "ImportCellAsTextCaption"
    Public Const dmRegViewSourceCaption As String = "ViewSourceCaption"
    Public Const dmRegUpdateCaption As String = "UpdateCaption"
    Public Const dmRegImportByNameCaption As String = "ImportByNameCaption"
    Public Const dmRegScaleShapeToFitCaption As String = "ScaleShapeToFitCaption"
    Public Const dmRegHideFeedbackBtn As String = "HideFeedbackBtn"
    Public Const dmRegHideFeedbackBtnMAC As String = "HideFeedbackBtnMAC"
    Public Const dmRegHideRegisterMAC As String = "HideRegisterMAC"
    Public Const dmRegHideAutoFitBtn As String = "HideAutoFitBtn"
    Public Const dmRegXLDMNamesOnly As String = "XLDMNamesOnly"
    Public Const dmRegXLDMNamesOnlyMAC As String = "XLDMNamesOnly"
    Public Const dmRegPPTRefreshNamesOnOpen As String = "RefreshNamesOnOpen"
    Public Const dmRegPPTRefreshNamesOnOpenMAC As String = "RefreshNamesOnOpen"
    Public Const dmRegWordRefreshNamesOnOpen As String = "RefreshNamesOnOpen"
    Public Const dmRegWordRefreshNamesOnOpenMAC As String = "RefreshNamesOnOpen"
    Public Const dmRegNotFromIEMsg As String = "NotFromIEMsg"
    Public Const dmRegExhibitAutoTextEntry As String = "ExhibitAutoTextEntry"
    Public Const dmRegExhibitSourceStyleName As String = "ExhibitSourceStyleName"
    Public Const dmRegExhibitSourceStyleNameMac As String = "ExhibitSourceStyleNameMac"
    Public Const dmRegExhibitPictureSourceStyleName As String = "ExhibitPictureSourceStyleName"
    Public Const dmRegExhibitADLineStyleName As String = "ExhibitADLineStyleName"
    Public Const dmRegExhibitHeadlineStyleName As String = "ExhibitHeadlineStyleName"
    Public Const dmRegExhibitHeadlineStyleNameMac As String = "ExhibitHeadlineStyleNameMac"
    Public Const dmRegExhibitBodyTextStyleName As String = "ExhibitBodyTextStyleName"
    Public Const dmRegExhibitHeadlineCaption As String = "ExhibitHeadlineCaption"
    Public Const dmRegExhibitCaptionLabel As String = "ExhibitCaptionLabel"
    Public Const dmRegExhibitCaptionStyleName As String = "ExhibitCaptionStyleName"
    Public Const dmRegExhibitCaptionStyleNameMac As String = "ExhibitCaptionStyleNameMac"
    Public Const dmRegPictureStyleName As String = "PictureStyleName"
    Public Const dmRegExhibitFootnoteText As String = "ExhibitFootnoteText"
    Public Const dmRegDefEmbWordTablePageWidth As String = "DefEmbWordTablePageWidth"
    Public Const dmRegAutoFitToWindowOverride As String = "AutoFitToWindowOverride"
    Public Const dmRegResolvePathConflict As String = "ResolvePathConflict"
    Public Const dmRegResolveByAddress As String = "ResolveByAddress"
    Public Const dmRegResolveVersion As String = "ResolveVersion"
    Public Const dmRegResolvePathConflictMAC As String = "ResolvePathConflictMAC"
    Public Const dmRegResolveByAddressMAC As String = "ResolveByAddressMAC"
    Public Const dmRegResolveVersionMAC As String = "ResolveVersionMAC"
    Public Const dmRegHighlightLinks As String = "HighlightLinks"
    Public Const dmRegHighlightLinksMAC As String = "HighlightLinksMAC"
    Public Const dmRegLinkHighlightColor As String = "LinkHighlightColor"
    Public Const dmRegLinkHighlightColorMAC As String = "LinkHighlightColorMAC"
    Public Const dmRegActiveGraphFieldHighLightColor As String = "ActiveGraphFieldHighLightColor"
    Public Const dmRegActiveGraphFieldHighLightColorMAC As String = "ActiveGraphFieldHighLightColorMAC"
    Public Const dmRegScaleInterval As String = "ScaleInterval"
    Public Const dmRegScaleIntervalMAC As String = "ScaleIntervalMAC"
    Public Const dmRegScalePictureUpKey As String = "ScalePictureUpKey"
    Public Const dmRegScalePictureUpKeyMAC As String = "ScalePictureUpKeyMAC"
    Public Const dmRegScalePictureDownKey As String = "ScalePictureDownKey"
    Public Const dmRegScalePictureDownKeyMAC As String = "ScalePictureDownKeyMAC"
    Public Const dmHotKeyPrefix As String = "Alt+Shift+" ' For hotkey labels on keyboard buttons.
    Public Const dmRegInlineCustomScalePrecision As String = "InlineCustomScalePrecision"
    Public Const dmRegInlineCustomScalePrecisionMAC As String = "InlineCustomScalePrecisionMAC"
    Public Const dmRegDefStetBlankRows As String = "DefStetBlankRows"
    Public Const dmRegEnDash As String = "EnDash"
    Public Const dmRegEnDashMAC As String = "EnDashMAC"
    Public Const dmRegNumFormatSuffixChrs As String = "NumFormatSuffixChrs"
    Public Const dmRegSymbolFootnotes As String = "SymbolFootnotes"
    Public Const dmRegSymbolFootnotesMAC As String = "SymbolFootnotesMAC"
    Public Const dmRegNumFormatsOutsideParens As String = "NumFormatsOutsideParens"
    Public Const dmRegNumFormatsOutsideParensMAC As String = "NumFormatsOutsideParensMAC"
    Public Const dmRegTreatAllSuperscriptsAsFootnotes As String = "TreatAllSuperscriptsAsFootnotes"
    Public Const dmRegTreatAllSuperscriptsAsFootnotesMAC As String = "TreatAllSuperscriptsAsFootnotesMAC"

    ' Codes for Asian Language Configuration
    Public Const dmRegJapaneseExhibitHex As String = "JapaneseExhibitHex"
    Public Const dmRegJapaneseHeadlineHex As String = "JapaneseHeadlineHex"
    Public Const dmRegJapaneseSourceHex As String = "JapaneseSourceHex"

    Public Const dmRegPPTWordDocPrintView As String = "PPTWordDocPrintView"
    Public Const dmRegExportSizing As String = "ExportSizing"
    Public Const dmRegExportSizingMAC As String = "ExportSizingMAC"
    Public Const dmRegExportHeight As String = "ExportHeight"
    Public Const dmRegExportHeightMAC As String = "ExportHeightMAC"
    Public Const dmRegExportWidth As String = "ExportWidth"
    Public Const dmRegExportWidthMAC As String = "ExportWidthMAC"
    Public Const dmRegExportUnits As String = "ExportUnits"
    Public Const dmRegExportUnitsMAC As String = "ExportUnitsMAC"
    Public Const dmRegShowCoiHandlerPopup As String = "ShowCoiHandlerPopup"
    Public Const dmRegProgressBarBeforePaste As String = "ProgressBarBeforePaste"

    ' Bitmap constants.
    Public Const dmPrompt As Integer = 0
    Public Const dmAlways As Integer = 1
    Public Const dmNever As Integer = 2

    Public Const dmColorTransparent As Integer = -5001 'New Color Constant

    Public Enum dmExhibitOperation
        dmChartPicture = 1
        dmTablePicture = 2
        dmWordTable = 4 ' Can also be used as dmExhibitType enum.
    End Enum

    ' Registry Keys for PPT and Word export
    Public Const dmRegHeaderFillColor As String = "HeaderFillColor"
    Public Const dmRegHeaderFillColorMac As String = "HeaderFillColorMac"
    Public Const dmRegExhibitCaptionInclude As String = "ExhibitCaptionInclude"
    Public Const dmRegExhibitCaptionIncludeMac As String = "ExhibitCaptionIncludeMac"
    Public Const dmRegExhibitHeadlineInclude As String = "ExhibitHeadlineInclude"
    Public Const dmRegExhibitHeadlineIncludeMac As String = "ExhibitHeadlineIncludeMac"
    Public Const dmRegExhibitHeaderInclude As String = "ExhibitHeaderInclude"
    Public Const dmRegExhibitHeaderIncludeMac As String = "ExhibitHeaderIncludeMac"
    Public Const dmRegExhibitHeaderText As String = "ExhibitHeaderText"
    Public Const dmRegExhibitHeaderTextMac As String = "ExhibitHeaderTextMac"
    Public Const dmRegExhibitHeaderStyleName As String = "ExhibitHeaderStyleName"
    Public Const dmRegExhibitHeaderStyleNameMac As String = "ExhibitHeaderStyleNameMac"
    Public Const dmRegExhibitHeaderInclLine As String = "ExhibitHeaderInclLine"
    Public Const dmRegExhibitHeaderInclLineMac As String = "ExhibitHeaderInclLineMac"
    Public Const dmRegExhibitSubHeaderInclude As String = "ExhibitSubHeaderInclude"
    Public Const dmRegExhibitSubHeaderIncludeMac As String = "ExhibitSubHeaderIncludeMac"
    Public Const dmRegExhibitSubHeaderText As String = "ExhibitSubHeaderText"
    Public Const dmRegExhibitSubHeaderTextMac As String = "ExhibitSubHeaderTextMac"
    Public Const dmRegExhibitSubHeaderStyleName As String = "ExhibitSubHeaderStyleName"
    Public Const dmRegExhibitSubHeaderStyleNameMac As String = "ExhibitSubHeaderStyleNameMac"
    Public Const dmRegExhibitFootInclude As String = "ExhibitFootInclude"
    Public Const dmRegExhibitFootIncludeMac As String = "ExhibitFootIncludeMac"

    ' Settings used by DM Export in PPT and Word
    Public Const dmDefExhibitCaptionStyleName As String = "Header"
    Public Const dmDefExhibitHeadlineStyleName As String = "Heading 6"
    Public Const dmDefExhibitHeaderStyleName As String = "Title"
    Public Const dmDefExhibitSubHeaderStyleName As String = "Subtitle"
    Public Const dmDefExhibitSourceStyleName As String = "Body Text 3"

    Public Const dmTableTypeStdReg As Integer = 1
    Public Const dmTableTypeTwoColReg As Integer = 2
    Public Const dmTableTypeLandReg As Integer = 3
    Public Const dmTableTypeStdLarge As Integer = 4
    Public Const dmTableTypeTwoColLarge As Integer = 5
    Public Const dmTableTypeLandLarge As Integer = 6

    Public Const dmResizeOff As Integer = 0
    Public Const dmResizeBySize As Integer = 1
    Public Const dmResizeByScale As Integer = 2

    Public Const dmResizeOffMsg As String = "None"
    Public Const dmResizeBySizeMsg As String = "By Size"
    Public Const dmResizeByScaleMsg As String = "By Scale"

    ' General.
    Public Const dmShapeVersion As String = "_Version"
    Public Const dmUnchanged As String = "Unchanged"
    Public Const dmAddrsAllFound As String = "All Sources Found"
    Public Const dmAddrsSomeMissing As String = "Some Sources N/A"
    Public Const dmPrintArea As String = "Print_Area"
    Public Const dmSelection As String = "Active Selection"
    Public Const dmNoRangeSel As String = "Nothing Selected"
    Public Const dmDefaultGridTolerance As Single = 3
    Public Const dmStdSuffix As String = " (standard)"
    Public Const dmTagAny As String = "\ANY"   ' Used by FindLocalizedTemplatePath function.
    Public Const dmChartTemp As String = "Temp" ' Temp name of embedded chart before renaming.

    Public Const dmCommentText As String = "Do not edit text of this table in Word (just formats); edit original source file and use BelreVo to update this text."

    Public Const dmWdRevisionsViewFinal As Integer = 0

    Public Const dmWdNull As Double = 9999999
    Public Const dmwdWrapMergeInline As Integer = 0

    ' Custom document properties used by the RalroMex applications, specifically the '
    ' PresLink and WordLink applications.
    Public Const dmPropVersion As String = "RalroMex.PresLink.Version"
    Public Const dmXMLVersion As String = "C591227E-C126-49DE-B816-0EB840665770"

    ' Document metatag names.
    Public Const dmDMDocPropPrefix As String = "_DM_"

    ' Document bookmark names.
    Public Const dmBookmarkDelim As String = "_"
    Public Const dmBookmarkPasteStart As String = "_TempPaste"

    ' Word Paste Based on Destination settings
    Public Const dmDestTypeTabbedTable As String = "Tabbed Table"

    ' DM Word Link originating action constants
    Public Const dmWordLinkImport As Integer = 0
    Public Const dmWordLinkEdit As Integer = 1
    Public Const dmWordLinkUpdate As Integer = 2

    ' Error messages issued by Open report functions.
    Public Const dmFileIsReadOnly As String = "File is read only"

    ' Table Router Sources with default styles on insert from Routers
    Public Const dmTableSourceFont As String = "Arial"
    Public Const dmTableBottomPadding As Double = 0

    ' Strings used for display in formatting preference dialogs
    Public Const dmTableAutoFitText As String = "Auto"
    Public Const dmTableRetainFirstColWidthText As String = "Retain"

    ' Constants used to store settings in Document Settings
    Public Const dmSettingWDPrefix As String = "RalroMex." ' All DM document settings should start with this
    Public Const dmSettingWDColorMenuFill As String = "RalroMex.WDColorMenuFill"
    Public Const dmSettingWDColorMenuText As String = "RalroMex.WDColorMenuText"
    Public Const dmSettingWDColorMenuBorder As String = "RalroMex.WDColorMenuBorder"
    Public Const dmSettingWDLastBorderColor As String = "RalroMex.WDLastBorderColor"
    Public Const dmSettingWDLastFillColor As String = "RalroMex.WDLastFillColor"
    Public Const dmSettingWDLastTextColor As String = "RalroMex.WDLastTextColor"

    Public Const dmActionIDSidebarPrefix As String = "Sidebar." ' Used to notify waiting Sidebars from DLSettingsModule
    Public Const dmActionIDSidebarPausePolling As String = "Sidebar.PausePolling"
    Public Const dmActionIDSidebarResumePolling As String = "Sidebar.ResumePolling"

    Public Const dmNodeCapitalizeHeaders As String = "CapitalizeHeaders"
    Public Const dmNodePlaceNumberFormats As String = "PlaceNumberFormats"
    Public Const dmNodeReformatNegatives As String = "ReformatNegatives"
    Public Const dmNodeIndentRowHeaders As String = "IndentRowHeaders"
    Public Const dmNodeWarnAboutErrors As String = "WarnAboutErrors"
    Public Const dmNodeCheckSpelling As String = "CheckSpelling"
    Public Const dmNodeCapitalizationExceptions As String = "CapitalizationExceptions"
    Public Const dmNodePrepositions As String = "Prepositions"
    Public Const dmNodePreposition As String = "Preposition"
    Public Const dmNodeCompanies As String = "Companies"
    Public Const dmNodeCompany As String = "Company"
    Public Const dmNodeNumberFormats As String = "NumberFormats"
    Public Const dmNodeNumberFormat As String = "NumberFormat"
    Public Const dmNodeBefore As String = "Before"
    Public Const dmNodeAfter As String = "After"
    Public Const dmNodeWrapErrorCells As String = "WrapErrorCells"
    Public Const dmNodeErrorMessages As String = "ErrorMessages"
    Public Const dmNodeErrorMessage As String = "ErrorMessage"

    Public Enum dmYesNoNull
        dmYes = -1
        dmNull = 0
        dmNo = 1
    End Enum

    Public Enum dmShapeInsertType
        dmMSGraph = 1
        dmXLC = 2
        dmXLC07 = 3
    End Enum

End Module
