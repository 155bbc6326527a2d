' Shared constants for an Excel add-in: product naming, file and folder names, keys under which
' preferences are stored, XML node names for clean-up settings, setting names, and message texts
' shown to the user. Most preference keys come in pairs, a base key and a second key ending in MAC
' or Mac. The two strings differ, so they are separate stored entries. A few Mac constants instead
' reuse the base key, so one entry serves both. dmPlainCaption returns the full product name,
' which is built from the company and product constants.
Option Strict On
Option Explicit On

Imports Point = System.Drawing.Point
Imports Clipboard = System.Windows.Clipboard
Imports XL = Microsoft.Office.Interop.Excel
Imports MSO = Microsoft.Office.Core
Imports System.Drawing.Drawing2D
Imports WF = System.Windows.Forms
Imports WN = System.Windows
Imports Font = System.Drawing.Font
Imports System.Drawing

Public Module mConst

    'Application related constants
    Public Const DMProductName As String = "PresLink"
    Public Const dmCompany As String = "RalroMex"
    ''' <summary>
    ''' Const folding joins the company, one space and the product name at compile time, so this
    ''' stays a true Const and follows any change to either part.
    ''' </summary>
    Public Const dmProductFullName As String = dmCompany & " " & DMProductName
    Public Const dmProductCodeName As String = "PresLinkXL"
    ''' <summary>
    ''' Defined as DMProductName rather than as a literal, so it always equals the product name.
    ''' </summary>
    Public Const dmProductCodeNamesPresLinkXL As String = DMProductName

    ''' <summary>
    ''' In menu captions a leading &amp; marks the next character as the keyboard accelerator, so
    ''' the first letter of the product name becomes the access key.
    ''' </summary>
    Public Const dmDefMenuTitle As String = "&" & DMProductName 'default title commandbar topmenu buttons


    'File names
    Public Const dmXLAFileName As String = "BelreVoXLAddIn.xla"

    'file/folder paths
    Public Const dmXLStartFolder As String = "\XLStart"
    ''' <summary>
    ''' Both XLStart fragments begin with a backslash, so they are appended straight onto a root
    ''' folder path without adding a separator; the longer one already includes the Microsoft\Excel
    ''' part.
    ''' </summary>
    Public Const dmAppDataXLStartFolder As String = "\Microsoft\Excel\XLStart"

    ''' <summary>
    ''' Folder names here carry no extension and file names do; all of them are bare names, to be
    ''' joined to some base folder.
    ''' </summary>
    Public Const dmFolderDefaultTemplate As String = "Default Template"
    Public Const dmFileStandardColorsXML As String = "StdColors.xml"
    Public Const dmFolderBackup As String = "Backup"
    Public Const dmFolderImages As String = "Images"
    Public Const dmFolderImagesAllShapes As String = "Shapes"
    Public Const dmFolderImagesXLCs As String = "XLCharts"
    ''' <summary>
    ''' The .xlsx extension implies the Open XML workbook format, so saving under this name needs a
    ''' matching file format.
    ''' </summary>
    Public Const dmFileTempXLS As String = "Temp.xlsx"
    Public Const dmFileRangeNamesAdmin As String = "Range Names Admin.xml"
    Public Const dmFileRangeNamesUser As String = "Range Names User.xml"
    Public Const dmFileSettings As String = "Settings.xml"
    Public Const dmFileTheme As String = "DMTheme.xml"
    ''' <summary>
    ''' Unlike the XLStart fragments, this relative path has no leading backslash, so joining it to
    ''' a root needs a separator, for example through Path.Combine.
    ''' </summary>
    Public Const dmMSThemesFolder As String = "Microsoft\Templates\Document Themes"
    Public Const dmThmColorsFolder As String = "Theme Colors"
    ''' <summary>
    ''' The trailing space is part of the value, so any code that compares or appends to it depends
    ''' on that space being kept.
    ''' </summary>
    Public Const dmDefThemesFolder As String = "Document Themes "

    'hh wordbasic
    Public Const rensaLorOnlineHelpModule As String = "presentation_linking"
    Public Const rensaLorOnlineHelpTopicSettings As String = "excel_user_settings"
    Public Const rensaLorOnlineHelpTopicOverview As String = "preslink_overview_excel"

    'Registry related constants
    '[Autocaption]
    Public Const dmRegAltCaption As String = "AltCaption"
    'old user check for template choice lock, moved to InPlaceSetting (low) 7/7/2016
    Public Const dmRegLockTemplateChoiceNonAdmin As String = "LT"
    '---------------------------------------------
    'dmRegPrefix ...[Preferences\XLPreferences]
    'dmregchartprefix (see xlconst)
    '[Preferences\XLPreferences]
    Public Const dmRegBlackFonts As String = "BlackFonts"
    ''' <summary>
    ''' From here on the values are key names of stored settings. Each MAC twin is a distinct
    ''' string, so Mac and base values are kept apart, and renaming a string leaves earlier saved
    ''' values under the old key.
    ''' </summary>
    Public Const dmRegBlackFontsMAC As String = "BlackFontsMAC"
    Public Const dmRegXLTableFillColor As String = "XLTableFillColor"
    Public Const dmRegXLTableFillColorMAC As String = "XLTableFillColorMAC"
    Public Const dmRegXLChartFontColor As String = "XLChartFontColor"
    Public Const dmRegXLChartFontColorMAC As String = "XLChartFontColorMAC"
    Public Const dmRegRemoveOSBorder As String = "RemoveOSBorder"
    Public Const dmRegRemoveOSBorderMAC As String = "RemoveOSBorderMAC"
    Public Const dmRegEmbeddedAsDefault As String = "EmbeddedAsDefault"
    ''' <summary>
    ''' Top and left positions each have a by-midpoint key and an offset key.
    ''' </summary>
    Public Const dmRegPosnTopByMidpoint As String = "TopByMidpoint"
    Public Const dmRegPosnTopOffset As String = "TopOffset"
    Public Const dmRegPosnLeftByMidpoint As String = "LeftByMidpoint"
    Public Const dmRegPosnLeftOffset As String = "LeftOffset"
    ''' <summary>
    ''' Defaults for conforming sizes and formats, inserting missing items and deleting extra ones;
    ''' the stored keys drop the Def part of the constant names.
    ''' </summary>
    Public Const dmRegDefConformSizes As String = "ConformSizes"
    Public Const dmRegDefConformFormats As String = "ConformFormats"
    Public Const dmRegDefInsertIfMissing As String = "InsertIfMissing"
    Public Const dmRegDefDeleteExtras As String = "DeleteExtras"
    Public Const dmRegGridTolerance As String = "GridTolerance"
    Public Const dmRegTakeShapePics As String = "TakeShapePics"
    Public Const dmRegDefMenuTitle As String = "DefMenuTitle"
    ''' <summary>
    ''' Two-letter keys: the stored names are just RU and GU, so search for them by the constant
    ''' name, not by the text.
    ''' </summary>
    Public Const dmRegCheckForRegistryUpdates As String = "RU"
    Public Const dmRegCheckForGlobalUpdates As String = "GU"
    Public Const dmRegCopyImages As String = "CopyImages"
    Public Const dmRegLastUpdate As String = "LastUpdate"
    ''' <summary>
    ''' Printer copy options exist for plain copies, charts and groups, and each has a separate MAC
    ''' key.
    ''' </summary>
    Public Const dmRegCopyWithXLPrinter As String = "CopyWithXLPrinter"
    Public Const dmRegCopyWithXLPrinterMAC As String = "CopyWithXLPrinterMAC"
    Public Const dmRegCopyWithXLChartPrinter As String = "CopyWithXLChartPrinter"
    Public Const dmRegCopyWithXLChartPrinterMAC As String = "CopyWithXLChartPrinterMAC"
    Public Const dmRegCopyWithXLGroupPrinter As String = "CopyWithXLGroupPrinter"
    Public Const dmRegCopyWithXLGroupPrinterMAC As String = "CopyWithXLGroupPrinterMAC"
    ''' <summary>
    ''' Prohibit keys form a Word set and a PowerPoint set, each with EmbXLS, EmbXLC and MSGraph
    ''' entries, alongside five general prohibit keys.
    ''' </summary>
    Public Const dmRegOKBitmap As String = "OKBitmap"
    Public Const dmRegProhibitXLRanges As String = "ProhibitXLRanges"
    Public Const dmRegProhibitSayOKBitmap As String = "ProhibitSayOKBitmap"
    Public Const dmRegProhibitSayOKXLScreen As String = "ProhibitSayOKXLScreen"
    Public Const dmRegProhibitChartObjects As String = "ProhibitChartObjects"
    Public Const dmRegProhibitNonPictures As String = "ProhibitNonPictures"
    Public Const dmRegProhibitWordEmbXLS As String = "ProhibitWordEmbXLS"
    Public Const dmRegProhibitWordEmbXLC As String = "ProhibitWordEmbXLC"
    Public Const dmRegProhibitWordMSGraph As String = "ProhibitWordMSGraph"
    Public Const dmRegProhibitPPTEmbXLS As String = "ProhibitPPTEmbXLS"
    Public Const dmRegProhibitPPTEmbXLC As String = "ProhibitPPTEmbXLC"
    Public Const dmRegProhibitPPTMSGraph As String = "ProhibitPPTMSGraph"
    Public Const dmRegHideXLCust As String = "HideXLCust"
    Public Const dmRegHidePPTMenus As String = "HidePPTMenus"
    Public Const dmRegHideEditNamedRanges As String = "HideEditNamedRanges"
    ''' <summary>
    ''' The constant name and the stored key differ here: the key text is DefIsTable.
    ''' </summary>
    Public Const dmRegDefIsTableForExportByName As String = "DefIsTable"
    Public Const dmRegWordTableBlack As String = "WordTableBlack"
    Public Const dmRegWordMergeMerge As String = "WordMergeMerge"
    Public Const dmRegWordMergeExtend As String = "WordMergeExtend"
    Public Const dmRegWordTableBlackMAC As String = "WordTableBlackMAC"
    Public Const dmRegWordMergeMergeMAC As String = "WordMergeMergeMAC"
    Public Const dmRegWordMergeExtendMAC As String = "WordMergeExtendMAC"
    ''' <summary>
    ''' Each table option pairs a base key with a MAC key whose text is the base text followed by
    ''' MAC.
    ''' </summary>
    Public Const dmRegTableStripFormats As String = "TableStripFormats"
    Public Const dmRegTableStripFormatsMAC As String = "TableStripFormatsMAC"
    Public Const dmRegTableStripSpaces As String = "TableStripSpaces"
    Public Const dmRegTableStripSpacesMAC As String = "TableStripSpacesMAC"
    Public Const dmRegTableKillBlanks As String = "TableKillBlanks"
    Public Const dmRegTableKillBlanksMAC As String = "TableKillBlanksMAC"
    Public Const dmRegTableReinsertTabs As String = "TableReinsertTabs"
    Public Const dmRegTableReinsertTabsMAC As String = "TableReinsertTabsMAC"
    Public Const dmRegTableNoPadding As String = "TableNoPadding"
    Public Const dmRegTableNoPaddingMAC As String = "TableNoPaddingMAC"
    Public Const dmRegTableAutoResize As String = "TableAutoResize"
    Public Const dmRegTableAutoResizeMAC As String = "TableAutoResizeMAC"
    Public Const dmRegTableFontNormal As String = "TableFontNormal"
    Public Const dmRegTableFontNormalMAC As String = "TableFontNormalMAC"
    Public Const dmRegAnnotateEXEPath As String = "AnnotateEXEPath"
    Public Const dmRegBuildTableWarning As String = "BuildTableWarning"
    Public Const dmRegAlwaysRemoveChartBorders As String = "AlwaysRemoveChartBorders"
    ''' <summary>
    ''' The stored key is just MovePercent, without the WordTable part of the constant name.
    ''' </summary>
    Public Const dmRegWordTableMovePercent As String = "MovePercent"
    Public Const dmRegWordTableMovePercentMAC As String = "MovePercentMAC"
    Public Const dmRegWordTableRemoveSymbolInCol As String = "RemoveSymbolInCol"
    Public Const dmRegWordTableRemoveSymbolInColMAC As String = "RemoveSymbolInColMAC"
    ''' <summary>
    ''' The stored key is PPTWordTables, shorter than the constant name.
    ''' </summary>
    Public Const dmRegPPTEmbWordTables As String = "PPTWordTables"
    Public Const dmRegDisableExportChartBMPs As String = "DisableExportChartBMPs"
    Public Const dmRegAllowXPTFDupe As String = "AllowXPTFDupe"
    ''' <summary>
    ''' Only a Mac key is defined for this setting, and its text ends in upper-case MAC.
    ''' </summary>
    Public Const dmRegProhibitProductManagerMac As String = "ProhibitProductManagerMAC"
    ''' <summary>
    ''' Export sizing is spread over four keys, ExportSizing, ExportUnits, ExportHeight and
    ''' ExportWidth, and each has its own MAC key.
    ''' </summary>
    Public Const dmRegExportSizing As String = "ExportSizing"
    Public Const dmRegExportSizingMAC As String = "ExportSizingMAC"
    Public Const dmRegExportUnits As String = "ExportUnits"
    Public Const dmRegExportUnitsMAC As String = "ExportUnitsMAC"
    Public Const dmRegExportHeight As String = "ExportHeight"
    Public Const dmRegExportHeightMAC As String = "ExportHeightMAC"
    Public Const dmRegExportWidth As String = "ExportWidth"
    Public Const dmRegExportWidthMAC As String = "ExportWidthMAC"
    'Allow Books and Themes
    Public Const dmRegAllowBookXLTX As String = "AllowBookXLTX"
    ''' <summary>
    ''' These Mac keys end in 'Mac', not 'MAC' as above; keep each spelling as written, since the
    ''' key text itself is what gets stored.
    ''' </summary>
    Public Const dmRegAllowBookXLTXMac As String = "AllowBookXLTXMac"
    Public Const dmRegAllowThemes As String = "AllowThemes"
    Public Const dmRegAllowThemesMac As String = "AllowThemesMac"
    Public Const dmRegKillTemplateFiles As String = "KillTemplateFiles"

    'Conditionally Show DealWorks Tab
    Public Const dmRegShowDealWorksTabMac As String = "ShowDealWorksTabMac"
    'mSGraph Format Dates
    Public Const dmRegMSGraphPreserveDateFormats As String = "MSGraphPreserveDateFormats"
    Public Const dmRegMSGraphPreserveDateFormatsMac As String = "MSGraphPreserveDateFormatsMac"
    ''' <summary>
    ''' Browser visibility, timeout and keep-open settings, each with a Mac key.
    ''' </summary>
    Public Const dmRegBrowserVisible As String = "BrowserVisible"
    Public Const dmRegBrowserVisibleMac As String = "BrowserVisibleMac"
    Public Const dmRegBrowserTimeout As String = "BrowserTimeout"
    Public Const dmRegBrowserTimeoutMac As String = "BrowserTimeoutMac"
    Public Const dmRegBrowserKeepOpen As String = "BrowserKeepOpen"
    Public Const dmRegBrowserKeepOpenMac As String = "BrowserKeepOpenMac"
    Public Const dmRegNeverCancelCheckout As String = "NeverCancelCheckout"
    Public Const dmRegNeverCancelCheckoutMac As String = "NeverCancelCheckoutMac"
    Public Const dmRegAlwaysUpdateFileID As String = "AlwaysUpdateFileID"
    Public Const dmRegAlwaysUpdateFileIDMac As String = "AlwaysUpdateFileIDMac"
    'scale to fit page in word
    Public Const dmRegWordPageConstrains As String = "PageConstrains"
    ''' <summary>
    ''' The key text is PageConstrains, spelled as shown; only the constant names carry Word.
    ''' </summary>
    Public Const dmRegWordPageConstrainsMAC As String = "PageConstrainsMAC"
    'scale up to fit in excel export
    Public Const dmRegScaleUpToFit As String = "ScaleUpToFit"
    Public Const dmRegScaleUpToFitMAC As String = "ScaleUpToFitMAC"
    'Word Tool
    Public Const dmRegHideWordTables As String = "HideWordTables"
    Public Const dmRegHideTabbedTables As String = "HideTabbedTables"
    Public Const dmRegHideSendTableAsPicture As String = "HideSendTableAsPicture"
    Public Const dmRegHideSendChartAsPicture As String = "HideSendChartAsPicture"
    Public Const dmRegHideSendCellAsText As String = "HideSendCellAsText"
    'Trim Character delimiters for comma
    Public Const dmRegTrimCharsDelimComma As String = "TrimCharsDelimComma"
    ''' <summary>
    ''' The MAC constant is defined as the base key, so both platforms read and write one shared
    ''' entry.
    ''' </summary>
    Public Const dmRegTrimCharsDelimCommaMAC As String = dmRegTrimCharsDelimComma

    'Chart font sizing
    Public Const dmRegChartLowestFontSize As String = "ChartLowestFontSize"
    Public Const dmRegChartHighestFontSize As String = "ChartHighestFontSize"
    ''' <summary>
    ''' As with the comma delimiter key, both Mac constants equal their base keys, so the lowest and
    ''' highest font sizes are shared across platforms.
    ''' </summary>
    Public Const dmRegChartLowestFontSizeMAC As String = dmRegChartLowestFontSize
    Public Const dmRegChartHighestFontSizeMAC As String = dmRegChartHighestFontSize

    'Resize Chart
    Public Const dmRegResizeChartOnExport As String = "ResizeChartOnExport"
    ''' <summary>
    ''' Again the MAC constant equals the base key, which gives one shared entry.
    ''' </summary>
    Public Const dmRegResizeChartOnExportMAC As String = dmRegResizeChartOnExport

    '-----------------------------------------------------------------------------------------

    'CommandLine and 2010
    Public Const dmRegNotFromIEMsg As String = "NotFromIEMsg"
    Public Const dmRegNoXLEvents As String = "NoXLEvents" 'XL specific

    'LinkedCharts
    Public Const dmRegStretchBottomLegend As String = "StretchBottomLegend" 'word only

    'LinkChanged/path resolution - strings just copied from XL ver, not confirmed in Word
    Public Const dmRegResolvePathConflict As String = "ResolvePathConflict"
    Public Const dmRegResolveByAddress As String = "ResolveByAddress"
    Public Const dmRegResolveVersion As String = "ResolveVersion"
    Public Const dmRegResolvePathConflictMAC As String = "ResolvePathConflictMAC"
    Public Const dmRegResolveByAddressMAC As String = "ResolveByAddressMAC"
    Public Const dmRegResolveVersionMAC As String = "ResolveVersionMAC"

    ' Adjust Y Axis min and max on Export
    Public Const dmRegAdjustYAxisOnImport As String = "AdjustYAxisOnImport"
    Public Const dmRegAdjustYAxisOnImportMAC As String = "AdjustYAxisOnImportMAC"

    'Insert Chart on Same Sheet
    Public Const dmRegInsChartSameSheet As String = "InsChartSameSheet"
    Public Const dmRegInsChartSameSheetMAC As String = "InsChartSameSheetMAC"
    'Standardize Fonts tool
    Public Const dmRegStandardFont As String = "StandardFont"
    ''' <summary>
    ''' StandardFont and StandardFonts are two different keys despite their similar names.
    ''' </summary>
    Public Const dmRegStandardFonts As String = "StandardFonts"

    Public Const dmRegNameRangeOnExport As String = "NameRangeOnExport"
    Public Const dmRegNameRangeOnExportMAC As String = "NameRangeOnExportMAC"

    'Rescale Picture on Export
    Public Const dmRegRescalePictureWidth As String = "RescalePictureWidth"
    Public Const dmRegRescalePictureWidthMAC As String = "RescalePictureWidthMAC"
    Public Const dmRegRescalePictureHeight As String = "RescalePictureHeight"
    Public Const dmRegRescalePictureHeightMAC As String = "RescalePictureHeightMAC"

    'ColorIDs (one value in Word and the other in Excel (replaced here)
    Public Const dmColorTextMenuName As String = "Text Color"
    Public Const dmColorFillMenuName As String = "Fill Color"
    Public Const dmColorBorderMenuName As String = "Border Color"

    'event manager
    Public Const dmRegUseEventMgr As String = "UseEventMgr"
    Public Const dmRegUseEventMgrMAC As String = "UseEventMgrMAC"

    ''' <summary>
    ''' A single key with no Mac variant.
    ''' </summary>
    Public Const dmRegOfficeIntegrationKey As String = "OfficeIntegration"

    ''' <summary>
    ''' The constant name and the key differ: the stored key is HaveUncheckedStaleValues.
    ''' </summary>
    Public Const dmRegStaleValuesWorkaround As String = "HaveUncheckedStaleValues"
    '-------------------------------------------------

    'Ranges
    Public Const dmUnchanged = "Unchanged"
    'Local Comment clue to last saved location/graph embedding from possibly updateable source
    Public Const dmEmbeddedClue = "Worksheet in"


    ''' <summary>
    ''' Print_Area is Excel's built-in defined name for a sheet's print range, so this text must
    ''' match it exactly.
    ''' </summary>
    Public Const dmPrintArea As String = "Print_Area"
    Public Const dmSelection As String = "Active Selection"
    Public Const dmNoRangeSel As String = "Nothing Selected"
    Public Const dmNoChartSel As String = "No Chart Selected"
    Public Const dmDefaultGridTolerance As Single = 3 'in points
    Public Const dmStdSuffix As String = " (standard)"
    ''' <summary>
    ''' Evaluates to a backslash followed by ANY, five characters in all.
    ''' </summary>
    Public Const dmTagAny As String = "\" & "ANY"


    'Charts
    Public Const dmChartTemp As String = "Temp"
    Public Const dmMaxXLUnits As Integer = 4095
    ''' <summary>
    ''' vbCrLf splits the message into separate lines; every piece is constant, so the joined text
    ''' is still a Const.
    ''' </summary>
    Public Const dmMsgIfChangeToUserLevel As String = "You have changed your status from 'Admininistrator' to 'User'." & vbCrLf &
        "As such, you may receive automated updates from the server based on your User Settings." & vbCrLf &
        "If your local templates and settings are more recent than the server templates and settings, " &
        "you may wish to create a backup first or log back in as an administrator."
    Public Const dmMsgIfChangeToAdminLevel As String = "You are now logged in as an Administrator." & vbCrLf &
        "Please note that automatic updates of user settings and templates from the server will be suspended." & vbCrLf &
        "This will help avoid the potential for overwriting your local copy with data from the server."
    Public Const dmMsgIfCannotInsertChart As String = "Excel cannot insert the chart and/or data sheet into this xls based workbook.  Xlsx based charts contain more rows and columns than older spreadsheet formats can accommodate.  You can either open this workbook in an earlier version of Excel, or open an xlsx workbook (without 'Compatibility Mode') and try again."
    Public Const rensaLorMsgIfCannotInsertSheet As String = "Excel cannot insert the sheets into the destination workbook, because it contains fewer rows and columns than the source workbook."
    Public Const dmChartRangeLM As String = "DataRange"
    ''' <summary>
    ''' An opaque fixed string: any edit, even to letter case, gives a different value.
    ''' </summary>
    Public Const dmXMLVersion As String = "C591227E-C126-49DE-B816-0EB840665770"
    Public Const dmStdShapeImgPrefix As String = "ImgStd"

    'WordTables
    Public Const dmTooLargeforWordTable As Integer = 100000 'points, width or height

    'Annotation
    Public Const dmAnnotatorEXEName As String = "DMAnnotate"
    ''' <summary>
    ''' Has the form Library.Class, and its first part equals dmAnnotatorEXEName.
    ''' </summary>
    Public Const dmAnnotatorClass As String = "DMAnnotate.iAnnotate"
    Public Const dmFileIsReadOnly As String = "File is read only"

    'sumbar
    Public Const dmSumBar = " " 'sumof bar for financial model
    ''' <summary>
    ''' dmSumBar is a single space and dmOldSumBar is six hyphens; the two differ, so code that
    ''' matches one does not match the other.
    ''' </summary>
    Public Const dmOldSumBar = "------" 'sumof bar for financial model

    'CleanUp
    Public Const dmNodeCapitalizeHeaders As String = "CapitalizeHeaders"
    ''' <summary>
    ''' Element names for the clean-up settings XML. Plural names such as Prepositions, Companies,
    ''' NumberFormats and ErrorMessages each pair with a singular name for one child entry.
    ''' </summary>
    Public Const dmNodePlaceNumberFormats As String = "PlaceNumberFormats"
    Public Const dmNodeReformatNegatives As String = "ReformatNegatives"
    Public Const dmNodeWarnAboutErrors As String = "WarnAboutErrors"
    Public Const dmNodeCheckSpelling As String = "CheckSpelling"
    Public Const dmNodeCapitalizationExceptions As String = "CapitalizationExceptions"
    Public Const dmNodePrepositions As String = "Prepositions"
    Public Const dmNodePreposition As String = "Preposition"
    Public Const dmNodeCompanies As String = "Companies"
    Public Const dmNodeCompany As String = "Company"
    Public Const dmNodeNumberFormats As String = "NumberFormats"
    Public Const dmNodeNumberFormat As String = "NumberFormat"
    Public Const dmNodeBefore As String = "Before" 'child node to NumberFormat
    Public Const dmNodeAfter As String = "After" 'child node to NumberFormat
    Public Const dmNodeWrapErrorCells As String = "WrapErrorCells"
    Public Const dmNodeErrorMessages As String = "ErrorMessages"
    Public Const dmNodeErrorMessage As String = "ErrorMessage"

    'Hidden setting
    Public Const dmSettingShowCleanUpNames As String = "RalroMex.PresLinkXL.ShowCleanUpNames"
    'Setttings Prefix
    Public Const dmSettingXLPrefix As String = "RalroMex."
    'Setting Last Used Colors (in middle of classes)
    Public Const dmSettingXLLastBorderColor As String = dmSettingXLPrefix & "XLLastBorderColor"
    ''' <summary>
    ''' These three names join dmSettingXLPrefix with a suffix, so the fill color setting is the
    ''' prefix followed by XLLastFillColor.
    ''' </summary>
    Public Const dmSettingXLLastFillColor As String = dmSettingXLPrefix & "XLLastFillColor"
    Public Const dmSettingXLLastTextColor As String = dmSettingXLPrefix & "XLLastTextColor"

    'PPT link send
    Public Const dmPowerpointIsUnavailableMsg As String = "PowerPoint is busy or not open or has no open slides."

    ''' <summary>
    ''' Caption of the add-in's message boxes.
    ''' </summary>
    Public Function dmPlainCaption() As String
        ' Returns dmProductFullName unchanged; because it is a function, it can be called or
        ' passed where a method is expected.
        Return dmProductFullName
    End Function
    ''' <summary>
    ''' Name of the tag that marks a worksheet the add-in has named, so a later save knows it changed.
    ''' </summary>
    Public Const DirtyTagName As String = "DMDirty"

End Module
