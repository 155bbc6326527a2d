' Collects the string keys, file and folder names, numeric codes, enumerations, default sizes and
' message texts the add-in uses, so each part of the program reads one shared spelling of each.
' Almost every member is a compile-time Const, and a Const is copied into each compiled caller, so
' editing a value here reaches another assembly only after that assembly is rebuilt. A few
' functions and parameterized properties build template file names from a folder and a fixed name.
' DmFileBlankPot is the only member that touches the disk and the logger; the rest hold no state
' and need no call order.
Option Explicit On
Option Strict On

Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
''' <summary>
''' Module members are shared and usable without qualification anywhere DMPresLinkPPT is in scope. A new
''' name here can make an unqualified reference elsewhere ambiguous.
''' </summary>
Module mConst

#Region "Top-level Constants"

    ''' <summary>
    ''' The product constants are plain text with no derivation between them, and dmPlainCaption at
    ''' the end returns dmProductFullName.
    ''' </summary>
    Public Const dmProductName As String = "PresLink"
    Public Const dmCompany As String = "RalroMex"
    ''' <summary>
    ''' Spelled out in full rather than built from dmCompany and dmProductName, so editing either of
    ''' those leaves this value unchanged.
    ''' </summary>
    Public Const dmProductFullName As String = "RalroMex PresLink"
    Public Const dmProductCodeNamesCommon As String = "Common"
    Public Const dmClientProdID As String = "25A3A82C-74B1-4B6F-B0DA-14B693D4B326"
    ''' <summary>
    ''' The leading ampersand makes the next character the keyboard accelerator when the text is
    ''' used as a menu caption; it is not part of the visible title.
    ''' </summary>
    Public Const dmDefMenuTitle As String = "&PresLink"

    'Registration Info
    Public Const dmGifExtension As String = ".gif"
    ''' <summary>
    ''' The S suffix makes these literals Short, matching the declared type under Option Strict.
    ''' </summary>
    Public Const dmBuildMonth As Short = 6S
    Public Const dmBuildDay As Short = 18S
    Public Const dmBuildYear As Short = 2007S

    ''' <summary>
    ''' Without the S suffix these are Integer literals; Option Strict still accepts them because a
    ''' constant expression that fits in Short converts implicitly.
    ''' </summary>
    Public Const dmExpirationMonth As Short = 1
    Public Const dmExpirationDay As Short = 31
    Public Const dmExpirationYear As Short = 2009
    Public Const dmTrialPeriod As Integer = 60 'in days
    Public Const dmUpdateInterval As Integer = 30 'in days

    ''' <summary>
    ''' Three distinct codes, 0, 1 and 2, for import, edit and update. dmWordLinkEdit and
    ''' dmWordLinkUpdate further down reuse 1 and 2, so an Integer alone does not say which set it
    ''' came from.
    ''' </summary>
    Public Const dmPPTLinkImport As Integer = 0
    Public Const dmPPTLinkEdit As Integer = 1
    Public Const dmPPTLinkUpdate As Integer = 2

    'OnlineHelp
    Public Const dmPPTOnlineHelpModule As String = "presentation_linking"
    ''' <summary>
    ''' Topic names sit beside the module name dmPPTOnlineHelpModule and are lowercase words joined
    ''' by underscores, passed on as written.
    ''' </summary>
    Public Const dmPPTOnlineHelpTopicLIW As String = "ppt_linked_item_wizard"
    Public Const dmPPTOnlineHelpTopicSettings As String = "ppt_user_settings"
    Public Const dmPPTOnlineHelpTopicOverview As String = "preslink_overview_ppt"

#End Region
#Region "Folders"

    ''' <summary>
    ''' Folder names are single path segments with no separators, so they are joined to a base
    ''' folder with IO.Path.Combine rather than pasted together.
    ''' </summary>
    Public Const dmFolderMetadata As String = "Metadata"
    Public Const dmFolderGlobal As String = "Global"
    Public Const dmFolderTemplates As String = "Templates"
    Public Const dmFolderDefaultTemplate As String = "Default Template"
    Public Const dmFolderBackup As String = "Backup"
    Public Const dmFolderImages As String = "Images"
    Public Const dmFolderCategories As String = "Categories"
    ''' <summary>
    ''' The three shape image folders are only names; nothing here nests them under dmFolderImages,
    ''' so any hierarchy comes from how callers combine them.
    ''' </summary>
    Public Const dmFolderImagesAllShapes As String = "Shapes"
    Public Const dmFolderImagesShapesStdSlides As String = "StdSlides"
    Public Const dmFolderImagesShapesStdShapes As String = "StdShapes"
    Public Const dmFolderImagesXLCs As String = "XLCharts"
    Public Const dmFolderImagesSlides As String = "Slides"

#End Region
#Region "Files"

    ''' <summary>
    ''' Each value is a bare file name with its extension; callers supply the folder.
    ''' </summary>
    Public Const dmFileTempXLS As String = "Temp.xlsx"
    Public Const dmFileStandardColorsXML As String = "StdColors.xml"
    Public Const dmFileStandardContent As String = "Standard Content.xml"
    Public Const dmFileShapeNamesAdmin As String = "Shape Names Admin.xml"
    Public Const dmFileRangeNamesAdmin As String = "Range Names Admin.xml"
    Public Const dmFileShapeNamesUser As String = "Shape Names User.xml"
    Public Const dmFileSettings As String = "Settings.xml"
    ''' <summary>
    ''' Has no extension, unlike its neighbours, and holds the same text as dmStandardSlides in the
    ''' Images region; changing one does not change the other.
    ''' </summary>
    Public Const dmFileStandardSlides As String = "Standard Slides"
    ''' <summary>
    ''' The constants after it name XML elements (Folder, File) and attributes (FolderName,
    ''' LinkByDefault, FileName). XML names are case-sensitive, so these values must match the
    ''' files' spelling exactly.
    ''' </summary>
    Public Const dmXMLVirtualFolderFileName As String = "VirtualFolders.xml"
    Public Const dmXMLFolderNode As String = "Folder"
    Public Const dmXMLFolderAttribName As String = "FolderName"
    Public Const dmXMLFolderLinkByDefault As String = "LinkByDefault"
    Public Const dmXMLFileNode As String = "File"
    Public Const dmXMLFileAttribName As String = "FileName"

    ''' <summary>
    ''' Icon file names carry no folder, so each lookup depends on the folder the caller combines
    ''' them with.
    ''' </summary>
    Public Const dmImgFileClosedFolderIcon As String = "ClosedFolderIcon.bmp"
    Public Const dmImgFileOpenFolderIcon As String = "OpenFolderIcon.bmp"
    Public Const dmImgFilePPTIcon As String = "PPTIcon.bmp"
    Public Const dmFileThemes As String = "Themes.xml"

#End Region
#Region "Theme Syncing"

    ''' <summary>
    ''' The only folder value with backslashes: a relative path of three segments, so one
    ''' Path.Combine with a base gives the nested folder. The other theme folder names are single
    ''' segments.
    ''' </summary>
    Public Const dmMSThemesFolder As String = "Microsoft\Templates\Document Themes"
    Public Const dmFDSThemesFolder As String = "Themes"
    Public Const dmThmColorsFolder As String = "Theme Colors"
    Public Const dmThmFontsFolder As String = "Theme Fonts"
    Public Const dmThmEffectsFolder As String = "Theme Effects"
    ''' <summary>
    ''' Element names for the theme parts; like every XML name here they are case-sensitive.
    ''' </summary>
    Public Const dmXMLThemeFileNode As String = "Theme"
    Public Const dmXMLColorFileNode As String = "Color"
    Public Const dmXMLFontFileNode As String = "Font"
    Public Const dmXMLEffectFileNode As String = "Effect"
    ''' <summary>
    ''' Same text as dmXMLFileAttribName and dmXMLFileNode in the Files region, kept as separate
    ''' constants.
    ''' </summary>
    Public Const dmXMLFileAttr As String = "FileName"
    Public Const dmXMLFile As String = "File"

#End Region
#Region "Standard Tag Strings"

    'PowerPoint
    Public Const dmPPTToolbarName As String = "BelreVo Presentation Linking and Formatting"

    '   Object Information
    Public Const dmTagPPTSource As String = "DMSoftTag"
    '   Attributes used with links of a single object to multiple source ranges...
    Public Const dmTagPPTSourceFlexible As String = "DMSoftTagFlexible"
    '   Old format for following:
    Public Const dmTagPPTFormatsShapeOld As String = "FormatsFrom"

    'COMMAND CONFORM DIFFERENCES
    '   Shape to copy formats to
    Public Const dmTagPPTFormatsShapeName As String = "FormatsShape"
    '   Slide containing shape copying formats to
    Public Const dmTagPPTFormatsSlideID As String = "FormatsSlideID"
    '   Name of file with source shape
    Public Const dmTagPPTFormatsFileName As String = "FormatsFileName"

    'COMMAND SET POSITION DIFFERENCES
    '   Shape to position
    Public Const dmTagPPTPositionShapeName As String = "PositionShape"
    '   Slide containing shape to position
    Public Const dmTagPPTPositionSlideID As String = "PositionSlideID"
    '   Specifies whether items should be vertically aligned by midpoint
    Public Const dmTagPPTPositionAlignVert As String = "PosnAlignVert"
    '   Stores midpoint position: True = midpoint, False = bounding box corner
    Public Const dmTagPPTPositionVertByMid As String = "PosnVertByMid"
    '   Specifies whether items should be horizontally aligned by midpoint
    Public Const dmTagPPTPositionAlignHoriz As String = "PosnAlignHoriz"
    '   Stores midpoint position: True = midpoint, False = bounding box corner
    Public Const dmTagPPTPositionHorizByMid As String = "PosnHorizByMid"

    'COMMAND SET SIZE DIFFERENCES
    '   Shape to size
    Public Const dmTagPPTSizeShapeName As String = "SizeShape"
    '   Slide containing shape to size
    Public Const dmTagPPTSizeSlideID As String = "SizeSlideID"
    '   Should the width be sized?
    Public Const dmTagPPTSizeDoWidth As String = "SizeWidth"
    '   Should the height be sized?
    Public Const dmTagPPTSizeDoHeight As String = "SizeHeight"

    'TEXT SYNCH
    Public Const dmTagPPTHoldsTitle As String = "HoldsTitle"
    Public Const dmTagPPTHoldsSubTitle As String = "HoldsSubTitle"
    Public Const dmTagPPTHoldsSectionTab As String = "HoldsSectionTab"
    ''' <summary>
    ''' The four Holds tags differ only in their suffix. This value spells Subsection with a
    ''' lowercase s, unlike the constant's name, so retyping the name as a literal would not match
    ''' under a case-sensitive comparison.
    ''' </summary>
    Public Const dmTagPPTHoldsSubSectionTab As String = "HoldsSubsectionTab"

    ''' <summary>
    ''' The text TOC is contained in NewTOC, so a Contains or EndsWith test for dmTagPPTTOC also
    ''' matches dmTagPPTNewTOC; compare whole values to tell them apart.
    ''' </summary>
    Public Const dmTagPPTTOC As String = "TOC"
    Public Const dmTagPPTNewTOC As String = "NewTOC"
    Public Const dmTagPPTAdjustRange As String = "AdjustRange"

    'Used for deleting extra TOC entries
    Public Const dmTagPPTExcludeFromLayout As String = "ExcludeFromLayout"
    'Used to store ID for slide to which a slide is linked, generally to return to it
    Public Const dmTagPPTInOriginalLayoutID As String = "InOriginalLayoutID"

    'Slide Tags
    '   Pointer to slide layout
    Public Const dmTagPPTSlideLayout As String = "SlideLayout"
    '   Name of template from which original slide is used
    Public Const dmTagPPTSlideLayoutTemplate As String = "LayoutTemplate"
    '   Source file from which Standard Slide was created
    Public Const dmTagPPTSlideSrcFile As String = "SlideSourceFile"
    '   Are shapes on slide linked?
    Public Const dmTagPPTSlideLinkShapes As String = "LinkShapes"
    '   ID of source slide in full-slide DM Insert
    Public Const dmTagPPTSlideSrcSlideID As String = "SlideIDOfSource"
    '   Index of source slide in full-slide DM Insert
    Public Const dmTagPPTSlideSrcSlideIndex As String = "SlideIndexOfSource"
    ' Slide type of a standard slide 
    Public Const dmTagPPTSlideStdSlideType As String = "StdSlideType"

    'General use
    Public Const dmTagPPTTempTag As String = "DMTemp"

    'Graphics
    Public Const dmTagPPTStretchHeight As String = "StretchHeight"
    Public Const dmTagPPTIdealHeight As String = "IdealHeight"
    Public Const dmTagPPTIdealWidth As String = "IdealWidth"

    ''' <summary>
    ''' The Flexible key is the plain key with Flexible appended, the same pattern as dmTagPPTSource
    ''' and dmTagPPTSourceFlexible, so a StartsWith test on the shorter name also matches the longer
    ''' one.
    ''' </summary>
    Public Const dmTagPPTTextLinks As String = "DMTextLinks"
    Public Const dmTagPPTTextLinksFlexible As String = "DMTextLinksFlexible"

    ''' <summary>
    ''' Whole-border keys. The per-side sets below add Left, Right, Top or Bottom, and their
    ''' visibility keys spell out Visibility instead of Vis.
    ''' </summary>
    Public Const dmTagPPTOrigBorderColor As String = "OrigBorderColor"
    Public Const dmTagPPTOrigBorderVis As String = "OrigBorderVis"

    '   Reformatting shapes
    Public Const dmTagPPTAlignedGridShape As String = "DMAlignedGridShape"

    ''' <summary>
    ''' In all three per-side groups each value is the constant's name without the dmTagPPT prefix.
    ''' </summary>
    Public Const dmTagPPTOrigBorderColorLeft As String = "OrigBorderColorLeft"
    Public Const dmTagPPTOrigBorderColorRight As String = "OrigBorderColorRight"
    Public Const dmTagPPTOrigBorderColorTop As String = "OrigBorderColorTop"
    Public Const dmTagPPTOrigBorderColorBottom As String = "OrigBorderColorBottom"

    ''' <summary>
    ''' Each of the three groups lists the sides in the same order, Left, Right, Top, Bottom.
    ''' </summary>
    Public Const dmTagPPTOrigBorderVisibilityLeft As String = "OrigBorderVisibilityLeft"
    Public Const dmTagPPTOrigBorderVisibilityRight As String = "OrigBorderVisibilityRight"
    Public Const dmTagPPTOrigBorderVisibilityTop As String = "OrigBorderVisibilityTop"
    Public Const dmTagPPTOrigBorderVisibilityBottom As String = "OrigBorderVisibilityBottom"

    Public Const dmTagPPTOrigBorderStyleLeft As String = "OrigBorderStyleLeft"
    Public Const dmTagPPTOrigBorderStyleRight As String = "OrigBorderStyleRight"
    Public Const dmTagPPTOrigBorderStyleTop As String = "OrigBorderStyleTop"
    Public Const dmTagPPTOrigBorderStyleBottom As String = "OrigBorderStyleBottom"

    Public Const dmTagPPTNoPageNumber As String = "NoPageNumber"

    Public Const dmTagPPTShapeIsMetafile As String = "ShapeIsMetafile"

    '   Disclaimer tag
    Public Const dmTagPPTSlideDisclaimer As String = "Disclaimer"
    ' highlight tag
    Public Const dmTagPPTSlideHighlight As String = "SlideHighlight"
    '    Promotional Standard Shape names 
    Public Const dmTagPPTBulletShapeName As String = "_MyCompanyBullets"

#End Region
#Region "Standard Registry Strings"

    'Features
    Public Const dmRegAltCaption As String = "AltCaption"
    ''' <summary>
    ''' The stored key is only the two letters, as with dmRegCheckForRegistryUpdates,
    ''' dmRegCheckForGlobalUpdates and dmRegCheckForTemplateUpdates below; the constant names are
    ''' the only readable record of each key.
    ''' </summary>
    Public Const dmRegLockTemplateChoiceNonAdmin As String = "LT"

    'Parameters
    Public Const dmRegBlackFonts As String = "BlackFonts"
    ''' <summary>
    ''' Many settings come as a base key and a variant whose constant name ends in MAC, as
    ''' BlackFonts and BlackFontsMAC here; compare the values, not the names, when pairing them.
    ''' </summary>
    Public Const dmRegBlackFontsMAC As String = "BlackFontsMAC"
    Public Const dmRegPictureFontColorMAC As String = "PictureFontColorMAC"
    Public Const dmRegXLTableFillColor As String = "XLTableFillColor"
    Public Const dmRegXLTableFillColorMAC As String = "XLTableFillColorMAC"
    Public Const dmRegXLChartFontColor As String = "XLChartFontColor"
    Public Const dmRegXLChartFontColorMAC As String = "XLChartFontColorMAC"
    Public Const dmRegNoLinkedChartZoom As String = "NoLinkedChartZoom"
    Public Const dmRegXLNonTransparentFillColor As String = "XLNonTransparentFillColor"
    Public Const dmRegXLNonTransparentFillColorMAC As String = "XLNonTransparentFillColorMAC"
    Public Const dmRegXLNonTransparentChartFontColor As String = "XLNonTransparentChartFontColor"
    Public Const dmRegXLNonTransparentChartFontColorMAC As String = "XLNonTransparentChartFontColorMAC"
    ''' <summary>
    ''' Print and Show keys are separate values, so the printed and on-screen default for the same
    ''' colour are stored independently.
    ''' </summary>
    Public Const dmRegDefTablePicFontColorPrint As String = "DefTablePicFontColorPrint"
    Public Const dmRegDefTablePicFontColorShow As String = "DefTablePicFontColorShow"
    Public Const dmRegDefTablePicFillColorPrint As String = "DefTablePicFillColorPrint"
    Public Const dmRegDefTablePicFillColorShow As String = "DefTablePicFillColorShow"
    Public Const dmRegDefChartFontColorPrint As String = "DefChartFontColorPrint"
    Public Const dmRegDefChartFontColorShow As String = "DefChartFontColorShow"
    ''' <summary>
    ''' Each picture colour key has Behavior and DarkSlide companions, every one with its own value
    ''' and a MAC form, so no two of them share a stored name.
    ''' </summary>
    Public Const dmRegPictureBackColor As String = "PictureBackColor"
    Public Const dmRegPictureBackColorMAC As String = "PictureBackColorMAC"
    Public Const dmRegPictureBackColorBehavior As String = "PictureBackColorBehavior"
    Public Const dmRegPictureBackColorBehaviorMAC As String = "PictureBackColorBehaviorMAC"
    Public Const dmRegPictureBorderColor As String = "PictureBorderColor"
    Public Const dmRegPictureBorderColorMAC As String = "PictureBorderColorMAC"
    Public Const dmRegPictureBorderColorBehavior As String = "PictureBorderColorBehavior"
    Public Const dmRegPictureBorderColorBehaviorMAC As String = "PictureBorderColorBehaviorMAC"
    Public Const dmRegPictureBackColorDarkSlide As String = "PictureBackColorDarkSlide"
    Public Const dmRegPictureBackColorDarkSlideMAC As String = "PictureBackColorDarkSlideMAC"
    Public Const dmRegPictureBorderColorDarkSlide As String = "PictureBorderColorDarkSlide"
    Public Const dmRegPictureBorderColorDarkSlideMAC As String = "PictureBorderColorDarkSlideMAC"
    Public Const dmRegRemoveOSBorder As String = "RemoveOSBorder"
    Public Const dmRegRemoveOSBorderMAC As String = "RemoveOSBorderMAC"
    Public Const dmRegPPTNamedShapesOnly As String = "PPTNamedShapesOnly"
    Public Const dmRegTrimCellSpaces As String = "TrimCellSpaces"
    ''' <summary>
    ''' Each of the top and left edges has a by-midpoint flag key and an offset key.
    ''' </summary>
    Public Const dmRegPosnTopByMidpoint As String = "TopByMidpoint"
    Public Const dmRegPosnTopOffset As String = "TopOffset"
    Public Const dmRegPosnLeftByMidpoint As String = "LeftByMidpoint"
    Public Const dmRegPosnLeftOffset As String = "LeftOffset"
    Public Const dmRegDefConformSizes As String = "ConformSizes"
    Public Const dmRegDefConformFormats As String = "ConformFormats"
    Public Const dmRegDefInsertIfMissing As String = "InsertIfMissing"
    Public Const dmRegDefDeleteExtras As String = "DeleteExtras"
    Public Const dmRegGridTolerance As String = "GridTolerance"
    ''' <summary>
    ''' DefMenuTitle and MenuTitle are separate keys; dmDefMenuTitle at the top holds a caption text
    ''' itself, not a key.
    ''' </summary>
    Public Const dmRegDefMenuTitle As String = "DefMenuTitle"
    Public Const dmRegMenuTitle As String = "MenuTitle"
    Public Const dmRegCheckForRegistryUpdates As String = "RU"
    Public Const dmRegDaysBWChecks As String = "DaysBWChecks"
    Public Const dmRegCheckForGlobalUpdates As String = "GU"
    Public Const dmRegCheckForTemplateUpdates As String = "TU"
    Public Const dmRegCopyImages As String = "CopyImages"
    Public Const dmRegMirrorServer As String = "MirrorServer"
    Public Const dmRegLastUpdate As String = "LastUpdate"
    Public Const dmRegTempParam As String = "TempParam"
    Public Const dmRegCopyWithXLPrinter As String = "CopyWithXLPrinter"
    Public Const dmRegCopyWithXLPrinterMAC As String = "CopyWithXLPrinterMAC"
    Public Const dmRegCopyWithXLChartPrinter As String = "CopyWithXLChartPrinter"
    Public Const dmRegCopyWithXLChartPrinterMAC As String = "CopyWithXLChartPrinterMAC"
    Public Const dmRegCopyWithXLGroupPrinter As String = "CopyWithXLGroupPrinter"
    Public Const dmRegCopyWithXLGroupPrinterMAC As String = "CopyWithXLGroupPrinterMAC"
    ''' <summary>
    ''' The three ToWordPL keys use the same import, edit and update wording as dmPPTLinkImport,
    ''' dmPPTLinkEdit and dmPPTLinkUpdate, but nothing here maps one to the other.
    ''' </summary>
    Public Const dmRegResizeImportToWordPL As String = "ResizeImportToWordPL"
    Public Const dmRegResizeEditToWordPL As String = "ResizeEditToWordPL"
    Public Const dmRegResizeUpdateToWordPL As String = "ResizeUpdateToWordPL"
    Public Const dmRegResizeBySize As String = "ResizeBySize"
    Public Const dmRegResizeImportToWordPLMAC As String = "ResizeImportToWordPLMAC"
    Public Const dmRegResizeEditToWordPLMAC As String = "ResizeEditToWordPLMAC"
    Public Const dmRegResizeUpdateToWordPLMAC As String = "ResizeUpdateToWordPLMAC"
    Public Const dmRegResizeBySizeMAC As String = "ResizeBySizeMAC"
    Public Const dmRegOKBitmap As String = "OKBitmap"
    ''' <summary>
    ''' The value LockOKBitmap leaves NonAdmin out of the constant's name.
    ''' </summary>
    Public Const dmRegLockNonAdminOKBitmap As String = "LockOKBitmap"
    ''' <summary>
    ''' Each Prohibit value equals its constant name without the dmReg prefix.
    ''' </summary>
    Public Const dmRegProhibitXLRanges As String = "ProhibitXLRanges"
    Public Const dmRegProhibitSayOKBitmap As String = "ProhibitSayOKBitmap"
    Public Const dmRegProhibitSayOKXLScreen As String = "ProhibitSayOKXLScreen"
    Public Const dmRegProhibitChartObjects As String = "ProhibitChartObjects"
    Public Const dmRegProhibitNonPictures As String = "ProhibitNonPictures"
    Public Const dmRegProhibitPPTEmbXLS As String = "ProhibitPPTEmbXLS"
    Public Const dmRegProhibitPPTEmbXLC As String = "ProhibitPPTEmbXLC"
    Public Const dmRegProhibitPPTMSGraph As String = "ProhibitPPTMSGraph"

    ''' <summary>
    ''' Links and slides each have an events-on key and a warned key, four separate values.
    ''' </summary>
    Public Const dmRegHideHighlightLinks As String = "HideHighlightLinks"
    Public Const dmRegHighlightLinksEventsOn As String = "HighlightLinksEventsOn"
    Public Const dmRegWarnedOnHighlightLinks As String = "WarnedOnHighlightLinks"
    Public Const dmRegHighlightSlidesEventsOn As String = "HighlightSlidesEventsOn"
    Public Const dmRegWarnedOnHighlightSlides As String = "WarnedOnHighlightSlides"
    Public Const dmRegSuppressWarningOnExportCellAsTextToTable As String = "SuppressWarningOnExportCellAsTextToTable"
    Public Const dmRegHideXLCust As String = "HideXLCust"
    ''' <summary>
    ''' The value HidePPTMenus is shorter than the constant name; search by value when looking for
    ''' stored data.
    ''' </summary>
    Public Const dmRegHidePPTMenusFromXL As String = "HidePPTMenus"
    Public Const dmRegHideNewXLS As String = "HideNewXLS"
    Public Const dmRegHideXLSettings As String = "HideXLSettings"
    Public Const dmRegHideApplyStdXLC As String = "HideApplyStdXLC"
    Public Const dmRegHideWordSettings As String = "HideWordSettings"
    Public Const dmRegHideWordTables As String = "HideWordTables"
    Public Const dmRegWordTableBlack As String = "WordTableBlack"
    Public Const dmRegWordMergeMerge As String = "WordMergeMerge"
    Public Const dmRegWordMergeExtend As String = "WordMergeExtend"
    Public Const dmRegWordTableBlackMAC As String = "WordTableBlackMAC"
    Public Const dmRegWordMergeMergeMAC As String = "WordMergeMergeMAC"
    Public Const dmRegWordMergeExtendMAC As String = "WordMergeExtendMAC"
    Public Const dmRegViewSourceCaption As String = "ViewSourceCaption"
    Public Const dmRegUpdateCaption As String = "UpdateCaption"
    Public Const dmRegPPTStretchPicHeight As String = "PPTStretchPicHeight"
    Public Const dmRegPPTStretchPicHeightMAC As String = "PPTStretchPicHeight"
    ''' <summary>
    ''' The value PPTWordTables drops Emb from the constant name.
    ''' </summary>
    Public Const dmRegPPTEmbWordTables As String = "PPTWordTables"
    Public Const dmRegStripTextSpaces As String = "StripTextSpaces"
    Public Const dmRegStripTextSpacesMAC As String = "StripTextSpaces"
    Public Const dmRegXLDMNamesOnly As String = "XLDMNamesOnly"
    Public Const dmRegXLDMNamesOnlyMAC As String = "XLDMNamesOnly"
    Public Const dmRegTableKillBlanks As String = "TableKillBlanks"
    Public Const dmRegTableKillBlanksMAC As String = "TableKillBlanksMAC"
    Public Const dmRegTableKillBlankRows As String = "TableKillBlankRows"
    Public Const dmRegTableKillBlankRowsMAC As String = "TableKillBlankRowsMAC"
    Public Const dmRegTableKillBlankCols As String = "TableKillBlankCols"
    Public Const dmRegTableKillBlankColsMAC As String = "TableKillBlankColsMAC"
    ''' <summary>
    ''' These keys end in mixed-case Mac, while many earlier keys end in MAC; keep each value
    ''' exactly as written rather than normalising the case.
    ''' </summary>
    Public Const dmRegPrintHiddenSlides As String = "PrintHiddenSlides"
    Public Const dmRegPrintHiddenSlidesMac As String = "PrintHiddenSlidesMac"
    Public Const dmRegPrintCurrentSlide As String = "PrintCurrentSlide"
    Public Const dmRegPrintCurrentSlideMac As String = "PrintCurrentSlideMac"
    Public Const dmRegShowToolbar As String = "ShowToolbar"
    Public Const dmRegShowToolbarMac As String = "ShowToolbarMac"
    ''' <summary>
    ''' Sizing mode, height, width and units are four separate keys, each with its own MAC form.
    ''' </summary>
    Public Const dmRegExportSizing As String = "ExportSizing"
    Public Const dmRegExportSizingMAC As String = "ExportSizingMAC"
    Public Const dmRegExportHeight As String = "ExportHeight"
    Public Const dmRegExportHeightMAC As String = "ExportHeightMAC"
    Public Const dmRegExportWidth As String = "ExportWidth"
    Public Const dmRegExportWidthMAC As String = "ExportWidthMAC"
    Public Const dmRegExportUnits As String = "ExportUnits"
    Public Const dmRegExportUnitsMAC As String = "ExportUnitsMAC"
    Public Const dmRegUseThemes As String = "UseThemes"
    Public Const dmRegUseThemesMac As String = "UseThemes"
    Public Const dmRegInsShapeXLChart As String = "InsShapeXLChart"
    Public Const dmRegHideFeedbackBtn As String = "HideFeedbackBtn"
    Public Const dmRegHideFeedbackBtnMAC As String = "HideFeedbackBtnMAC"
    Public Const dmRegLinkShapesOnSlideImport As String = "LinkShapesOnSlideImport"
    Public Const dmRegLinkShapesOnSlideImportMAC As String = "LinkShapesOnSlideImportMAC"
    Public Const dmRegPPTRefreshNamesOnOpen As String = "RefreshNamesOnOpen"
    Public Const dmRegPPTRefreshNamesOnOpenMAC As String = "RefreshNamesOnOpen"
    Public Const dmRegWordRefreshNamesOnOpen As String = "RefreshNamesOnOpen"
    Public Const dmRegWordRefreshNamesOnOpenMAC As String = "RefreshNamesOnOpen"
    Public Const dmRegNotFromIEMsg As String = "NotFromIEMsg"
    Public Const dmRegDontLoadTemplate As String = "DontLoadTemplate"
    ''' <summary>
    ''' Only the key name is set here; its unit and default come from wherever it is read.
    ''' </summary>
    Public Const dmRegAppStartTemplateLoadDelay As String = "AppStartTemplateLoadDelay"
    Public Const dmRegDontCopyTemplateFromBackup As String = "DontCopyTemplateFromBackup"
    Public Const dmRegNoSeparateAppendix As String = "NoSeparateAppendix"
    Public Const dmRegTOCDefaultLayout As String = "TOCDefaultLayout"
    Public Const dmRegTOCDefaultLayoutMac As String = "TOCDefaultLayoutMac"
    Public Const dmRegTOCSecNumbering As String = "TOCSecNumbering"
    Public Const dmRegTOCSecNumberingMac As String = "TOCSecNumberingMac"
    Public Const dmRegEnforceNumbersOnSectionTabs As String = "EnforceNumbersOnSectionTabs"
    Public Const dmRegEnforceNumbersOnSectionTabsMac As String = "EnforceNumbersOnSectionTabsMac"
    Public Const dmRegTOCNoFontResizeMac As String = "TOCNoFontResizeMac"
    Public Const dmRegPageNumbersInTOC As String = "PageNumbersInTOC"
    Public Const dmRegPageNumbersInTOCMac As String = "PageNumbersInTOCMac"
    Public Const dmRegAppendixKeyWords As String = "AppendixKeyWords"
    Public Const dmRegAppendixKeyWordsMac As String = "AppendixKeyWordsMac"
    Public Const dmRegDefEmbWordTablePageWidth As String = "DefEmbWordTablePageWidth"
    Public Const dmRegAvoidEmbWordCrop As String = "AvoidEmbWordCrop"
    Public Const dmRegAutoPresVersPrompt As String = "AutoPresVersPrompt"
    Public Const dmRegStampOnSave As String = "StampOnSave"
    Public Const dmRegResolvePathConflict As String = "ResolvePathConflict"
    Public Const dmRegResolveByAddress As String = "ResolveByAddress"
    Public Const dmRegResolveVersion As String = "ResolveVersion"
    Public Const dmRegResolvePathConflictMAC As String = "ResolvePathConflictMAC"
    Public Const dmRegResolveByAddressMAC As String = "ResolveByAddressMAC"
    Public Const dmRegResolveVersionMAC As String = "ResolveVersionMAC"
    Public Const dmRegHighlightLinksMAC As String = "HighlightLinksMAC"
    Public Const dmRegHighlightLinks As String = "HighlightLinks"
    Public Const dmRegLinkHighlightColor As String = "LinkHighlightColor"
    Public Const dmRegSlideHighlightColor As String = "SlideHighlightColor"
    ''' <summary>
    ''' The value keeps a capital L in HighLight, as the constant name does; a lookup typed with
    ''' Highlight would differ in case.
    ''' </summary>
    Public Const dmRegActiveGraphFieldHighLightColor As String = "ActiveGraphFieldHighLightColor"
    Public Const dmRegLinkHighlightColorMAC As String = "LinkHighlightColorMAC"
    Public Const dmRegSlideHighlightColorMAC As String = "SlideHighlightColorMAC"
    Public Const dmRegActiveGraphFieldHighLightColorMAC As String = "ActiveGraphFieldHighLightColorMAC"
    Public Const dmRegPreserveNumberFormatting As String = "PreserveNumberFormatting"
    Public Const dmRegPreserveNumberFormattingMAC As String = "PreserveNumberFormattingMAC"
    Public Const dmRegUserChangedActiveTemplate As String = "UserChangedActiveTemplate"
    ''' <summary>
    ''' The value is plural, UnlinkedContentFolders, while the constant name is singular.
    ''' </summary>
    Public Const dmRegUnlinkedContentFolder As String = "UnlinkedContentFolders"
    Public Const dmRegPPTScaleByWidth As String = "ScaleByWidth"
    Public Const dmRegPPTScaleByWidthMAC As String = "ScaleByWidthMAC"
    Public Const dmRegStretchChartPicToPHMAC As String = "StretchChartPicToPHMAC"
    Public Const dmRegStretchTablePicToPHMAC As String = "StretchTablePicToPHMAC"
    Public Const dmRegStretchChartPicToPH As String = "StretchChartPicToPH"
    Public Const dmRegStretchTablePicToPH As String = "StretchTablePicToPH"
    Public Const dmRegStdShapesLastUsedPres As String = "StdShapesLastUsedPres"
    Public Const dmRegStdSlidesLastUsedPres As String = "StdSlidesLastUsedPres"
    Public Const dmRegLegacyDisclaimerText As String = "LegacyDisclaimerText"
    Public Const dmRegDisclaimerReminderText As String = "DisclaimerReminderText"
    Public Const dmRegMainMenuNewPres As String = "MainMenuNewPres"
    Public Const dmRegMainMenuNewPresMAC As String = "MainMenuNewPresMAC"
    Public Const dmRegMainMenuInsertSlides As String = "MainMenuInsertSlides"
    Public Const dmRegMainMenuInsertSlidesMAC As String = "MainMenuInsertSlidesMAC"
    Public Const dmRegMainMenuInsertShapes As String = "MainMenuInsertShapes"
    Public Const dmRegMainMenuInsertShapesMAC As String = "MainMenuInsertShapesMAC"
    Public Const dmRegScaleChart2007 As String = "RegScaleChart2007"
    Public Const dmRegAllowStdContent As String = "AllowStdContent"
    Public Const dmRegAllowStdContentMAC As String = "AllowStdContentMAC"
    Public Const dmRegMakeAltBlankPot As String = "MakeAltBlankPot"
    Public Const dmRegShapeThumbPoorQuality As String = "ShapeThumbPoorQuality"
    Public Const dmRegSortShapeNames As String = "SortShapeNames"
    Public Const dmRegShowCoiHandlerPopup As String = "ShowCoiHandlerPopup"

    Public Const dmRegInsSlidesLastBrowseDir As String = "InsSlidesLastBrowseDir"
    Public Const dmRegInsSlidesSharePointLastBrowseDir As String = "InsSlidesSharePointLastBrowseDir"
    Public Const dmRegMSGraphPreserveDateFormats As String = "MSGraphPreserveDateFormats"
    Public Const dmRegMSGraphPreserveDateFormatsMac As String = "MSGraphPreserveDateFormatsMac"
    Public Const dmRegPreserveTextBoxFormat As String = "PreserveTextBoxFormat"
    Public Const dmRegTablesImgWriter As String = "TablesImgWriter"
    Public Const dmRegChartsImgWriter As String = "ChartsImgWriter"
    Public Const dmRegGroupsImgWriter As String = "GroupsImgWriter"

    Public Const dmRegScalePicOnImport As String = "ScalePicOnImport"
    ''' <summary>
    ''' The dmPicScalingMode enum below shares this key's wording, but nothing here converts between
    ''' the stored value and the enum.
    ''' </summary>
    Public Const dmRegPicScalingMode As String = "PicScalingMode"
    Public Const dmRegResetZoom As String = "ResetZoom"
    Public Const dmRegDisableXLEventsOnImport As String = "DisableXLEventsOnImport"
    Public Const dmRegActivateWordTableForMetadata As String = "ActivateWordTableForMetadata"
    ''' <summary>
    ''' The value is the same text as the name of the enum declared next; nothing here ties the two
    ''' together.
    ''' </summary>
    Public Const dmRegEmbeddedDocCloseMethod As String = "EmbeddedDocCloseMethod"
    Public Const dmRegEnableHoverPreviews As String = "EnableHoverPreviews"
    Public Const dmRegUseEventMgr As String = "UseEventMgr"
    Public Const dmRegUseEventMgrMAC As String = "UseEventMgrMAC"

    ''' <summary>
    ''' Members have explicit values, so their numbers stay fixed if members are reordered or added.
    ''' CType of an Integer with no matching member still succeeds and yields an unnamed value. Zero
    ''' is the default of any enum, so an unassigned variable of this type reads as ChooseByBitness.
    ''' </summary>
    Public Enum EmbeddedDocCloseMethod
        ChooseByBitness = 0 'warn and match bitness
        DocClose = 1 'use Doc.Close
        CommandBarClose = 2 'use CommandBar.Close
    End Enum

    ''' <summary>
    ''' As zero, dmPicScalingModeFitPH is the default of a variable of this type that was never
    ''' assigned.
    ''' </summary>
    Public Enum dmPicScalingMode
        dmPicScalingModeFitPH = 0
        dmPicScalingModeMatchWidth = 1
        dmPicScalingModeStretch = 2
    End Enum

    'Parameter values
    Public Const dmPrompt As Integer = 0
    ''' <summary>
    ''' dmPrompt, dmAlways and dmNever form one three-way choice, 0 to 2. The TOC layout and section
    ''' numbering codes that follow also start at 0, so the same Integer means different things
    ''' depending on the setting it came from.
    ''' </summary>
    Public Const dmAlways As Integer = 1
    Public Const dmNever As Integer = 2
    '   Table of contents
    Public Const dmOneColumnFit As Integer = 0
    Public Const dmOneColumnMulti As Integer = 1
    Public Const dmTwoColumnFit As Integer = 2
    '   Section numbering
    Public Const dmSecNumRoman As Integer = 0
    ''' <summary>
    ''' Only two codes, 0 and 1, are named; any other number has no meaning here.
    ''' </summary>
    Public Const dmSecNumArabic As Integer = 1

    'ID of PPT View Color switch menu, not yet is default 2003 object model
    Public Const dmPPTXPViewColorGrayscaleMenuID As Integer = 5874
    ''' <summary>
    ''' Plain Integers with no enum, so a wrong ID compiles without complaint.
    ''' </summary>
    Public Const dmPPTXPViewColorBlackWhiteMenuID As Integer = 5876

    'maximums to avoid image size problems
    Public Const dmPPTShapesPerPage As Integer = 16
    ''' <summary>
    ''' 16 is an exact multiple of 4: a full page laid out row by row is four complete rows of four.
    ''' </summary>
    Public Const dmPPTShapesPerRow As Integer = 4

#End Region
#Region "Standard Shape Names"

    'Subtitle for section tab shape names changed to underscore on a certain date
    Public Const dmPPTShapeSlideSubtitle As String = "_Section_Name"
    ''' <summary>
    ''' The current and the older subtitle names are separate constants, and neither is built from
    ''' the other, so code that must recognise both has to test each.
    ''' </summary>
    Public Const dmPPTShapeSlideSubtitleOld As String = "_Slide_Subtitle"

    ''' <summary>
    ''' The leading underscore is part of the shape name, as with the section, bullet and TOC names
    ''' elsewhere here.
    ''' </summary>
    Public Const dmShapeVersion As String = "_Version"
    Public Const dmShapeProjName As String = "_ProjectName"

#End Region
#Region "Standard Strings"

    Public Const dmUnchanged As String = "Unchanged"
    ''' <summary>
    ''' Two texts for the same status, one for all sources found and one for some missing.
    ''' </summary>
    Public Const dmAddrsAllFound As String = "All Sources Found"
    Public Const dmAddrsSomeMissing As String = "Some Sources N/A"
    Public Const dmUserDefined As String = "User Defined"
    ''' <summary>
    ''' Print_Area is Excel's built-in defined name for a sheet's print area, so the underscore and
    ''' casing must stay exactly as written.
    ''' </summary>
    Public Const dmPrintArea As String = "Print_Area"
    Public Const dmSelection As String = "Active Selection"
    Public Const dmNoRangeSel As String = "Nothing Selected"
    Public Const dmTOCTitle As String = "Table of Contents"
    ''' <summary>
    ''' The full and the short form of the TOC heading.
    ''' </summary>
    Public Const dmTOCTitleB As String = "Contents"

#End Region
#Region "Default Values"

    ''' <summary>
    ''' Returns only a file name, Blank.potx or Blank.pot, chosen by the flag or by whether a
    ''' Blank.potx exists in the given folder.
    ''' </summary>
    Public Function DmFileBlankPot(Optional ByVal blankPotPath As String = "", Optional ByVal forcePotx As Boolean = False) As String
        ' The flag returns before any disk access, so no path is needed in that case.
        If forcePotx Then
            Return "Blank.potx"
        Else
            Try
                ' IsNullOrEmpty covers both an empty string and Nothing, so with either the disk
                ' is never checked. Otherwise the folder is combined with Blank.potx and checked:
                ' a folder holding that file gives Blank.potx, and one without it falls through to
                ' Blank.pot.
                If Not String.IsNullOrEmpty(blankPotPath) AndAlso DMVBLibB.iFile.FileExists(System.IO.Path.Combine(blankPotPath, "Blank.potx")) Then Return "Blank.potx"
            Catch ex As Exception
                ' An exception from combining the path or from the existence check is logged and
                ' then dropped, so the caller still gets the Blank.pot fallback instead of an
                ' error.
                Logger.LogError(ex)
            End Try

            ' Only the name comes back, never the joined path, so callers must combine it with the
            ' same folder they passed in.
            Return "Blank.pot"
        End If
    End Function
    ''' <summary>
    ''' The Integer literal 3 widens to Single implicitly, which Option Strict allows.
    ''' </summary>
    Public Const dmDefaultGridTolerance As Single = 3

#End Region
#Region "Miscellaneous"

    ''' <summary>
    ''' The leading space is part of the value, so appending it straight to a name gives, for
    ''' example, Agenda (standard).
    ''' </summary>
    Public Const dmStdSuffix As String = " (standard)"
    ''' <summary>
    ''' VB strings have no escape sequences, so the value is a backslash followed by ANY.
    ''' </summary>
    Public Const dmTagAny As String = "\ANY"

    'XL Constants
    Public Const dmXLCalcManual As Integer = -4135
    ''' <summary>
    ''' This -4137 and dmXLCalcManual's -4135 are the numeric values of Excel's xlMaximized and
    ''' xlCalculationManual, so they can be assigned to late-bound Excel properties without an
    ''' interop reference.
    ''' </summary>
    Public Const dmXLMaximized As Integer = -4137
    Public Const dmChartTemp As String = "Temp"
    Public Const dmXLUserDefined As Integer = 22

#End Region
#Region "Message strings"

    ''' <summary>
    ''' Joining constant strings and vbCrLf with &amp; is itself a constant expression, so the whole
    ''' three-line message is fixed at compile time.
    ''' </summary>
    Public Const dmMsgIfChangeToUserLevel As String = "You have changed your status from 'Admininistrator' to 'User'." & vbCrLf _
        & "As such, you may receive automated updates from the server based on your User Settings." & vbCrLf _
        & "If your local templates and settings are more recent than the server templates and settings, you may wish to create a backup first or log back in as an administrator."


    ''' <summary>
    ''' Built the same way, three lines joined by vbCrLf.
    ''' </summary>
    Public Const dmMsgIfChangeToAdminLevel As String = "You are now logged in as an Administrator." & vbCrLf _
        & "Please note that automatic updates of user settings and templates from the server will be suspended." & vbCrLf _
        & "This will help avoid the potential for overwriting your local copy with data from the server."

    ''' <summary>
    ''' The second piece starts with two spaces because &amp; adds nothing between the parts;
    ''' without them the sentences would run together.
    ''' </summary>
    Public Const dmMsgPromptForTemplateUpdate As String = "There may be updates to your firm's formats and branding customizations." & _
    "  Do you want to check for the latest updates now?"

    Public Const dmMsgPromptForTemplateUpdateRetry As String = "Template files failed to download. Reach out to your internal IT to ensure access to your SharePoint tenant. If the issue persists please contact BelreVo support. Would you like to retry syncing the templates?"

#End Region
#Region "PowerPoint Constants"

    ''' <summary>
    ''' The F suffix makes these Single literals; both end in .25, a binary fraction, so the values
    ''' are held exactly in Single.
    ''' </summary>
    Public Const dmPPTDefaultTextBoxHeight As Single = 31.25F
    Public Const dmPPTDefaultTextBoxWidth As Single = 60.25F

    Public Const dmColorPreserveExisting As String = "Preserve existing"
    Public Const dmColorMakeTransparent As String = "Make transparent (remove)"
    ''' <summary>
    ''' Comparisons against these choice texts must include the trailing colon on this one.
    ''' </summary>
    Public Const dmColorSetToSelected As String = "Set to selected color:"

    ''' <summary>
    ''' A fixed Integer colour value, distinct from dmNoColor (-2) in the Images region; the two are
    ''' not interchangeable.
    ''' </summary>
    Public Const dmNoColorColor As Integer = 15658729

#End Region
#Region "Properties"

    ''' <summary>
    ''' DocID and Version use dotted, namespaced names, while ProjectName below has no prefix.
    ''' dmShapeProjName names a shape, _ProjectName, not this property.
    ''' </summary>
    Public Const dmPropDocID As String = "RalroMex.PresLink.DocID"
    Public Const dmPropVersion As String = "RalroMex.PresLink.Version"
    Public Const dmPropProjName As String = "ProjectName"

#End Region
#Region "Miscellaneous (cont.)"

    ''' <summary>
    ''' A pair of markers, lowercase with underscores, unlike the other strings here.
    ''' </summary>
    Public Const dmInitStart As String = "init_start"
    Public Const dmInitEnd As String = "init_end"

    ''' <summary>
    ''' Held as text, not as a Guid value, so any match against it is a string match on this exact
    ''' form.
    ''' </summary>
    Public Const dmXMLVersion As String = "C591227E-C126-49DE-B816-0EB840665770"

    'string identifying files in the standard shapes library
    Public Const dmStdShapeImgPrefix As String = "ImgStd"

#End Region
#Region "Images"

    'Link Update modes
    Public Const dmWordLinkEdit As Integer = 1
    ''' <summary>
    ''' Word modes start at 1; no Word code mirrors dmPPTLinkImport = 0.
    ''' </summary>
    Public Const dmWordLinkUpdate As Integer = 2

    Public Const dmFileIsReadOnly As String = "File is read only"

    ''' <summary>
    ''' $ is plain text in a VB string, but it is an anchor in regular expressions, so it must be
    ''' escaped if it is ever used in a pattern.
    ''' </summary>
    Public Const dmDelimiter As String = "$"

    ''' <summary>
    ''' A negative Integer, so it cannot collide with dmNoColorColor or any other non-negative
    ''' colour number.
    ''' </summary>
    Public Const dmNoColor As Integer = -2

    Public Const dmAll As String = "All"
    Public Const dmOpenFiles As String = "Open Files"

    ''' <summary>
    ''' Shape images use .emf, slide images .png and backup images .bmp, each extension marking a
    ''' different kind of image.
    ''' </summary>
    Public Const dmInsertShapeImgExt As String = ".emf"
    Public Const dmInsertSlideImgExt As String = ".png"
    ''' <summary>
    ''' 1250 by 850 is a width-to-height ratio of about 1.47.
    ''' </summary>
    Public Const dmSlideThumbWidth As Integer = 1250
    Public Const dmSlideThumbHeight As Integer = 850
    Public Const dmBackupInsertImgExt As String = ".bmp"

    ' Folder structure
    Public Const dmImgShapePrefix As String = "Img_Shape_"
    ''' <summary>
    ''' The delimiter is the same underscore that ends both prefixes, so splitting an image file
    ''' name on it also splits the prefix into Img, Slide and the rest.
    ''' </summary>
    Public Const dmImgSlidePrefix As String = "Img_Slide_"
    Public Const dmImgSlideDelimiter As String = "_"

    ''' <summary>
    ''' Base names without an extension; the JSON constants below and the Slides and Shapes POT
    ''' functions append their extensions to these.
    ''' </summary>
    Public Const dmStandardShapes As String = "Standard Shapes"
    Public Const dmStandardSlides As String = "Standard Slides"
    Public Const dmJsonFileExtension As String = ".json"
    ''' <summary>
    ''' Concatenating two Consts is a constant expression, so this is fixed at compile time as
    ''' Standard Shapes.json.
    ''' </summary>
    Public Const dmStandardShapesJson As String = dmStandardShapes + dmJsonFileExtension
    Public Const dmStandardSlidesJson As String = dmStandardSlides + dmJsonFileExtension
    ''' <summary>
    ''' This module property takes the template folder as an argument. For "Default Template" it
    ''' returns "Default Template\Standard Slides.json". An empty folder yields the bare file name,
    ''' which resolves against the current directory, and Nothing makes Path.Combine raise
    ''' ArgumentNullException.
    ''' </summary>
    ''' <summary>
    ''' The template's standard slides presentation: its full name in the given template folder,
    ''' or with vFullName False or no folder only the file name.
    ''' </summary>
    Public Function dmFileStandardSlidesPOT(Optional vActiveTemplatePath As String = "", Optional vFullName As Boolean = True) As String
        ' With vFullName True the folder and name are joined: Default Template gives Default
        ' Template\Standard Slides.potx, and the empty default gives just Standard Slides.potx.
        ' With False the folder is never used, so even Nothing is accepted; with True an explicit
        ' Nothing makes Path.Combine throw ArgumentNullException.
        Return If(vFullName, IO.Path.Combine(vActiveTemplatePath, dmStandardSlides & ".potx"), dmStandardSlides & ".potx")
    End Function
    Public Function dmFileStandardShapesPOT(Optional vActiveTemplatePath As String = "", Optional vFullName As Boolean = True) As String
        ' Same scheme, built from dmStandardShapes, so renaming that constant renames this file
        ' too.
        Return If(vFullName, IO.Path.Combine(vActiveTemplatePath, dmStandardShapes & ".potx"), dmStandardShapes & ".potx")
    End Function
    Public Function dmFileStandardColorsPOT(Optional vActiveTemplatePath As String = "", Optional vFullName As Boolean = True) As String
        ' Same scheme, but the file name is a literal, not built from a constant.
        Return If(vFullName, IO.Path.Combine(vActiveTemplatePath, "Standard Colors.potx"), "Standard Colors.potx")
    End Function
    ''' <summary>
    ''' A parameterized read-only property, called like a function; its folder argument is required,
    ''' unlike the optional one on the POT functions.
    ''' </summary>
    Public ReadOnly Property dmFileStandardSlidesJSON(vActiveTemplatePath As String) As String
        Get
            Return IO.Path.Combine(vActiveTemplatePath, dmStandardSlidesJson)
        End Get
    End Property
    Public ReadOnly Property dmFileStandardShapesJSON(vActiveTemplatePath As String) As String
        Get
            ' With Default Template this gives Default Template\Standard Shapes.json.
            Return IO.Path.Combine(vActiveTemplatePath, dmStandardShapesJson)
        End Get
    End Property
#End Region

#Region "tables of contents etc"

    ''' <summary>
    ''' Layout names as strings, separate from the Integer TOC codes such as dmOneColumnFit; nothing
    ''' here converts between the two.
    ''' </summary>
    Public Const dmTOCLayoutOnePageFit As String = "OnePageFit"
    Public Const dmTOCLayoutTwoColumnFit As String = "TwoColumnFit"
    Public Const dmTOCLayoutMultiPage As String = "MultiPage"
    Public Const dmTOCBody As String = "_NewTOCBody"
    ''' <summary>
    ''' dmTOCBody2 extends dmTOCBody, so a StartsWith test for dmTOCBody also matches the second;
    ''' compare whole names to tell them apart.
    ''' </summary>
    Public Const dmTOCBody2 As String = "_NewTOCBody2"
    Public Const dmTOCAppendix As String = "_Appendix"

#End Region

#Region "Settings and stuff"

    'Settings and stuff
    Public Const dmSettingPPTPrefix As String = "RalroMex."
    ''' <summary>
    ''' Each setting below repeats the prefix text literally rather than concatenating
    ''' dmSettingPPTPrefix, so changing the prefix does not change them.
    ''' </summary>
    Public Const dmSettingExportMSGraphVisible As String = "RalroMex.PresLinkXL.ExportMSGraphVisible"
    Public Const dmSettingPPTColorMenuFill As String = "RalroMex.PPTColorMenuFill"
    Public Const dmSettingPPTColorMenuText As String = "RalroMex.PPTColorMenuText"
    Public Const dmSettingPPTColorMenuBorder As String = "RalroMex.PPTColorMenuBorder"
    Public Const dmSettingPPTLastBorderColor As String = "RalroMex.PPTLastBorderColor"
    Public Const dmSettingPPTLastFillColor As String = "RalroMex.PPTLastFillColor"
    Public Const dmSettingPPTLastTextColor As String = "RalroMex.PPTLastTextColor"
    Public Const dmSettingPPTInsSlidesMenu As String = "RalroMex.PPTInsSlidesMenu"
    Public Const dmSettingPPTBulletTemplateMenu As String = "RalroMex.PPTTemplateBullet"
    ''' <summary>
    ''' The values end in PPTBlackFont and PPTPictureFontColor, shorter than the constant names.
    ''' </summary>
    Public Const dmSettingFontColorOnImportChecked As String = "RalroMex.PPTBlackFont"
    Public Const dmSettingPictureFontColorOnImportChecked As String = "RalroMex.PPTPictureFontColor"

#End Region

#Region "MainFramework"
    ' MainFramework Action Ids
    Public Const ActionID_Sidebar_Prefix As String = "Sidebar."
    ''' <summary>
    ''' Each action ID spells out the ActionID_Sidebar_Prefix text rather than concatenating it, yet
    ''' starts with it, so a StartsWith test on the prefix matches all four.
    ''' </summary>
    Public Const ActionID_Sidebar_HighlightActiveFields As String = "Sidebar.HighlightActiveFields"
    Public Const ActionID_Sidebar_UnighlightActiveFields As String = "Sidebar.UnhighlightActiveFields"
    Public Const ActionID_Sidebar_ToggleVisibility As String = "Sidebar.ToggleVisibility"
    Public Const ActionID_Sidebar_PitchlyTab As String = "Sidebar.ShowPitchlyTab"
#End Region

    Public Const dmXmlImageFileName As String = "ImageFilePath.xml"
    ''' <summary>
    ''' An XML element name; it must match the file's spelling and case exactly.
    ''' </summary>
    Public Const dmXmlImageTagName As String = "FilePath"


    ''' <summary>
    ''' Caption of the add-in's message boxes.
    ''' </summary>
    Public Function dmPlainCaption() As String
        ' A function rather than a Const, so callers read the value from this assembly at run time
        ' and a change here reaches them without rebuilding them.
        Return dmProductFullName
    End Function

End Module
End Namespace
