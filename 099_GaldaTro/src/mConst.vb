' Shared constants and defaults for the library: registry value names and their defaults for
' undo/redo, AutoColor, picture and event options, settings keys, macro names, colours, folder and
' registry path pieces, and border slot numbers. Colours are OLE values, with red in the low byte,
' green in the middle and blue in the high byte. Many values are matched as text, so a changed
' string only works if every reader and writer agrees.
Imports System.Drawing
Imports BelreVo.Utilities.Office

Public Module mConst
#Region " Company Names "
    ''' <summary>
    ''' The prefixed keys below spell their prefix out rather than reuse this constant, so editing
    ''' it alone leaves them unchanged.
    ''' </summary>
    Public Const dmCompany As String = "RalroMex"
#End Region

    Public Const dmProjectName As String = "DMXLLibB"

    Public Const dmPlainCaption = "BelreVo"
    Public Const dmXLName = "Excel"

#Region " Worksheet Stuff "
    Public Const dmInfoDeleteRow = "R"
    Public Const dmInfoDeleteCol = "C"
    Public Const dmInfoDeleteSheet = "S"
#End Region

#Region " Undo/Redo Constants "
#Region " Undo/Redo Macros "
    ''' <summary>
    ''' Macro names kept as plain text; nothing links them to their procedures at compile time, so a
    ''' rename must be made in both places.
    ''' </summary>
    Public Const dmGenericUndoRedo = "Generic"
    Public Const dmCommentUndoRedo = "Comment"
    Public Const dmSetDMUndoMacro = "SetDMUndo_NET"
    Public Const dmUndoMacro = "DMUndo_NET"
    Public Const dmRedoMacro = "DMRedo_NET"
#End Region

#Region " Undo/Redo Stacks "
    Public Const dmHoldStackPrefix = "HOLD"
#End Region

    ''' <summary>
    ''' The &amp; marks the next letter as the menu accelerator, and the trailing space separates
    ''' the action: dmUndoPrefix &amp; "Formula" gives "&amp;Undo Formula", shown with U underlined,
    ''' followed by dmUndoRedoSuffix.
    ''' </summary>
    Public Const dmUndoRedoSuffix = " (FDS)"
    Public Const dmUndoPrefix = "&Undo "
    Public Const dmRedoPrefix = "&Redo "

#Region " Undo/Redo Registry Settings "
    Public Const dmProductNamesUndoRedo = "UndoRedo"

    ''' <summary>
    ''' Each name pairs with a dmDefaultUndo* default below. The last three carry "Undo" in their
    ''' text, so they equal dmUndoRowHeights, dmUndoColWidths and dmUndoMetadata; the others differ
    ''' from their dmUndo* partners.
    ''' </summary>
    Public Const dmRegUndoCellMax = "UndoCellMax"
    Public Const dmRegUndoFontName = "FontName"
    Public Const dmRegUndoFontSize = "FontSize"
    Public Const dmRegUndoFontColor = "FontColor"
    Public Const dmRegUndoFontStyle = "FontStyle"
    Public Const dmRegUndoUnderline = "Underline"
    Public Const dmRegUndoStrikethrough = "Strikethrough"
    Public Const dmRegUndoScripts = "Scripts"
    Public Const dmRegUndoHorizAlign = "HorizAlign"
    Public Const dmRegUndoVertAlign = "VertAlign"
    Public Const dmRegUndoOrientation = "Orientation"
    Public Const dmRegUndoIndents = "Indents"
    Public Const dmRegUndoShrinkToFit = "ShrinkToFit"
    Public Const dmRegUndoWrapText = "WrapText"
    Public Const dmRegUndoMergeCells = "MergeCells"
    Public Const dmRegUndoNumberFormat = "NumberFormat"
    Public Const dmRegUndoBorders = "Borders"
    Public Const dmRegUndoCellColor = "CellColor"
    Public Const dmRegUndoFormula = "Formula"
    Public Const dmRegUndoRowHeights = "UndoRowHeights"
    Public Const dmRegUndoColWidths = "UndoColWidths"
    Public Const dmRegUndoMetadata = "UndoMetadata"
#End Region

    ''' <summary>
    ''' Both names hold the same text, so the plain and MAC lookups read one registry value; the
    ''' other MAC pairs differ by their suffix.
    ''' </summary>
    Public Const dmRegXLDMNamesOnly As String = "XLDMNamesOnly"
    Public Const dmRegXLDMNamesOnlyMAC As String = "XLDMNamesOnly"
    Public Const dmRegMaxCopyPictureAttempts As String = "MaxCopyPictureAttempts"
    Public Const dmRegMaxCopyPictureAttemptsMAC As String = "MaxCopyPictureAttemptsMAC"
    Public Const dmRegScreenUpdateFixNumber As String = "ScreenUpdateFixNumber"
    Public Const dmRegExtraCellsToUnhide As String = "ExtraCellsToUnhide"
    Public Const dmRegDotNetExcelAccess As String = "DotNetExcelAccess"
    Public Const dmRegFallBackToDotNetExcelAccess As String = "FallBackToDotNetExcelAccess"

    Public Const dmUndoFormula As String = "UndoFormula"
    Public Const dmUndoNumberFormat As String = "UndoNumberFormat"
    Public Const dmUndoFontColor As String = "UndoFontColor"
    Public Const dmUndoFontName As String = "UndoFontName"
    Public Const dmUndoFontSize As String = "UndoFontSize"
    Public Const dmUndoFontStyle As String = "UndoFontStyle"
    Public Const dmUndoUnderline As String = "UndoUnderline"
    Public Const dmUndoStrikethrough As String = "UndoStrikethrough"
    Public Const dmUndoScripts As String = "UndoScripts"
    Public Const dmUndoHorizAlign As String = "UndoHorizAlign"
    Public Const dmUndoVertAlign As String = "UndoVertAlign"
    Public Const dmUndoOrientation As String = "UndoOrientation"
    Public Const dmUndoIndents As String = "UndoIndents"
    Public Const dmUndoShrinkToFit As String = "UndoShrinkToFit"
    Public Const dmUndoWrapText As String = "UndoWrapText"
    Public Const dmUndoMergeCells As String = "UndoMergeCells"
    Public Const dmUndoCellColor As String = "UndoCellColor"
    Public Const dmUndoBorders As String = "UndoBorders"
    Public Const dmUndoRowHeights As String = "UndoRowHeights"
    Public Const dmUndoColWidths As String = "UndoColWidths"
    Public Const dmUndoMetadata As String = "UndoMetadata"

#Region " Undo/Redo Registry Default Values "
    ''' <summary>
    ''' Integer default for dmRegUndoCellMax; each Boolean default here is True, one per dmRegUndo*
    ''' name above.
    ''' </summary>
    Public Const dmDefaultUndoCellMax As Integer = 1000
    Public Const dmDefaultUndoFontName As Boolean = True
    Public Const dmDefaultUndoFontSize As Boolean = True
    Public Const dmDefaultUndoFontColor As Boolean = True
    Public Const dmDefaultUndoFontStyle As Boolean = True
    Public Const dmDefaultUndoUnderline As Boolean = True
    Public Const dmDefaultUndoStrikethrough As Boolean = True
    Public Const dmDefaultUndoScripts As Boolean = True
    Public Const dmDefaultUndoHorizAlign As Boolean = True
    Public Const dmDefaultUndoVertAlign As Boolean = True
    Public Const dmDefaultUndoOrientation As Boolean = True
    Public Const dmDefaultUndoIndents As Boolean = True
    Public Const dmDefaultUndoShrinkToFit As Boolean = True
    Public Const dmDefaultUndoWrapText As Boolean = True
    Public Const dmDefaultUndoMergeCells As Boolean = True
    Public Const dmDefaultUndoNumberFormat As Boolean = True
    Public Const dmDefaultUndoBorders As Boolean = True
    Public Const dmDefaultUndoCellColor As Boolean = True
    Public Const dmDefaultUndoFormula As Boolean = True
    Public Const dmDefaultUndoRowHeights As Boolean = True
    Public Const dmDefaultUndoColWidths As Boolean = True
    Public Const dmDefaultUndoMetadata As Boolean = True
#End Region
#End Region

#Region " Events Registry Settings "
    Public Const dmRegDontDisableXLEvents = "DontDisableExcelEvents"
    Public Const dmRegSetDMOnEntry = "SetDMOnEntry"
    ''' <summary>
    ''' Must match the name Excel calls for OnEntry; mDOM.DMOnEntry forwards to DMOnEntryImpl, which
    ''' passes the selected range to AutoColor.
    ''' </summary>
    Public Const dmOnEntryFunction = "DMOnEntry_NET"
#End Region

#Region " Miscellaneous "
    Public Const dmRegDisableSidebarUndo = "DisableSidebarUndo"
#End Region

#Region " Color Constants "
    ''' <summary>
    ''' &amp;H8000 sets only the green byte to 80 hex; &amp;H66FF&amp; is red FF, green 66, blue 00,
    ''' and its trailing &amp; makes it a Long literal whose value 26367 fits an Integer.
    ''' </summary>
    Public Const dmDarkGreen As Integer = &H8000
    Public Const dmPlum As Integer = &H663399
    Public Const dmOrange As Integer = &H66FF&
    Public Const dmAqua As Integer = &H808000
#End Region

#Region " AutoColor Constants "
#Region " Registry "
    Public Const dmProductNamesAutoColor = "AutoColor"

    'Bool variables
    Public Const dmRegAutoColorOn = "On"
    Public Const dmRegAutoColorHyperlinks = "HyperLinks"
    Public Const dmRegAutoColorText = "Text"
    Public Const dmRegAutoColorDates = "Dates"
    Public Const dmRegAutoColorBelreVoFormula = "BelreVoFormula"

    'Color variables
    Public Const dmRegInputColor = "InputColor"
    Public Const dmRegPartialInputColor = "PartialInputColor"
    Public Const dmRegFormulaColor = "FormulaColor"
    Public Const dmRegHyperlinkColor As String = "HyperLinkColor"
    Public Const dmRegWksLinkColor As String = "WksLinkColor"
    Public Const dmRegWkbLinkColor As String = "WkbLinkColor"
    Public Const dmRegDummyNumberColor As String = "DummyNumberColor"
    Public Const dmRegContextLinkColor As String = "ContextLinkColor"
    Public Const dmRegOtherBelreVoFormulaColor As String = "OtherBelreVoFormulaColor"
    Public Const dmRegAuditableBelreVoFormulaColor As String = "AuditableBelreVoFormulaColor"
#End Region
#End Region

    ''' <summary>
    ''' mDOM.ChartsImgWriter and GroupsImgWriter read their names from HKEY_CURRENT_USER and convert
    ''' the text to a Boolean.
    ''' </summary>
    Public Const dmRegTablesImgWriter As String = "TablesImgWriter"
    Public Const dmRegChartsImgWriter As String = "ChartsImgWriter"
    Public Const dmRegGroupsImgWriter As String = "GroupsImgWriter"

#Region " PowerPoint Settings "
    ''' <summary>Prefix for PowerPoint settings keys stored in the [XL] database</summary>
    Public Const dmSettingPPTPrefix As String = "RalroMex."

    ''' <summary>Registry values and their MAC equivalents (for backwards compatibility)</summary>
    Public Const dmRegBlackFonts = "BlackFonts"
    ''' <summary>
    ''' mDOM.BlackFontsMAC reads the MAC name from HKEY_LOCAL_MACHINE, giving False when no value is
    ''' set.
    ''' </summary>
    Public Const dmRegBlackFontsMAC = "BlackFontsMAC"
    Public Const dmRegPictureFontColor = "PictureFontColor"
    Public Const dmRegPictureFontColorMAC = "PictureFontColorMAC"

    ''' <summary>Database key for "Black Fonts" item</summary>
    Public Const dmSettingFontColorOnImportChecked As String = dmSettingPPTPrefix & "PPTBlackFont"

    ''' <summary>Database key for "Picture Font Color"</summary>
    Public Const dmSettingPictureFontColorOnImportChecked As String = dmSettingPPTPrefix & "PPTPictureFontColor"
#End Region

#Region " AutoColor-on Constants "
    Public Const dmDefaultAutoColorOn = False
    Public Const dmDefaultAutoColorHyperlinks = False
    Public Const dmDefaultAutoColorText = False
    Public Const dmDefaultAutoColorDates = False
    Public Const dmDefaultAutoColorBelreVoFormula = False

    ''' <summary>Special input has no color.</summary>
    Public Const dmNoColor As Integer = -2

    ''' <summary>No color?</summary>
    Public Const dmNoColorColor As Integer = &HEEEEE9
#End Region

#Region " Color Constants "
    ''' <summary>
    ''' Fields, not constants, because ToOle is a call rather than a constant expression; they are
    ''' set when the module initialises and stay writable. Color.Blue gives 255 × 65536 = 16711680.
    ''' </summary>
    Public dmDefaultInputColor As Integer = Drawing.ColorTranslator.ToOle(Color.Blue)
    Public dmDefaultPartialInputColor As Integer = Drawing.ColorTranslator.ToOle(Color.Red)
    Public dmDefaultFormulaColor As Integer = Drawing.ColorTranslator.ToOle(Color.Black)

    ''' <summary>
    ''' BelreVo formulas start in the formula colour, as the colour settings cache reads them.
    ''' </summary>
    Public Function dmDefaultAuditableBelreVoFormulaColor() As Integer
        ' Reads dmDefaultFormulaColor on each call, so a change to that field carries over.
        Return dmDefaultFormulaColor
    End Function

    Public Function dmDefaultOtherBelreVoFormulaColor() As Integer
        Return dmDefaultFormulaColor
    End Function
    ''' <summary>
    ''' Allowed as Const because dmAqua is one; &amp;H808000 is blue 80, green 80, red 00.
    ''' </summary>
    Public Const dmDefaultHyperLinkColor As Integer = dmAqua
    Public dmDefaultWksLinkColor As Integer = Drawing.ColorTranslator.ToOle(Color.Black)
    Public dmDefaultWkbLinkColor As Integer = Drawing.ColorTranslator.ToOle(Color.Red)
    Public Const dmDefaultDummyNumberColor As Integer = dmOrange
    ''' <summary>
    ''' FromArgb(88, 128, 179) becomes 88 + 128 × 256 + 179 × 65536 = 11763800.
    ''' </summary>
    Public dmDefaultContextLinkColor As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(88, 128, 179))

    ''' <summary>
    ''' ReadOnly fixes only the array reference; callers can still overwrite elements. With the
    ''' parenthesis kept, "FDS(" is not a substring of "FDSC(" or "FDSR(".
    ''' </summary>
    Public ReadOnly dmDefaultExternalLinkFunctions() As String = {"FDSC(", "FDSR(", _
                                                          "FDSRC(", "FDS(", _
                                                          "FDSZ(", "FDSB(", _
                                                          "FDSN(", "FDSTHIS(", _
                                                          "FDSRB(", "FDSRN(", _
                                                          "FDSRZ", "^=", "^%"}

    ''' <summary>
    ''' White is 16777215 in either form since all three bytes are FF; RGB also puts red in the low
    ''' byte, so RedRgbColor is 255, as ToOle(Color.Red) is.
    ''' </summary>
    Public ReadOnly WhiteOleColor As Integer = Drawing.ColorTranslator.ToOle(Color.White)
    Public ReadOnly WhiteRgbColor As Integer = RGB(255, 255, 255)
    Public ReadOnly RedRgbColor As Integer = RGB(255, 0, 0)
#End Region

#Region " Ultralight Log In "
    Public Const dmRegHistoricalPeriods = "HistoricalPeriods"
    Public Const dmRegProjectedPeriods = "ProjectedPeriods"
    Public Const dmRegUseSumBar = "UseSumBar"
    Public Const dmRegGroupSumRows = "GroupSumRows"
    Public Const dmRegAutoExpandCols = "AutoExpandCols"

    ''' <summary>
    ''' Each length must equal its marker: "_bdm." has 5 characters and ".edm" has 4, so slicing by
    ''' a stale length goes off by the difference.
    ''' </summary>
    Public Const dmBDM = "_bdm."
    Public Const dmEDM = ".edm"
    Public Const dmBDMLen = 5
    Public Const dmEDMLen = 4

    Public Const dmTopMargin = 10
    Public Const dmLeftMargin = 8
    Public Const dmLabelAdjustment = 4
    Public Const dmSpacing = 4

    Public Const dmChartTemp = "Temp"
#End Region

#Region " DealMaver Installation Settings "
    ''' <summary>
    ''' The leading backslash lets these be appended to a folder path that has no trailing
    ''' separator.
    ''' </summary>
    Public Const dmXLStartFolder = "\XLStart"

    Public Const dmAppDataXLStartFolder = "\Microsoft\Excel\XLStart"

    ''' <summary>
    ''' DMOpenRec (used to open DealModel files) goes here, autoback goes here.
    ''' </summary>
    Public Const dmBackupFolderName = "\Backup"

    ''' <summary>
    ''' Registry path pieces: dmRegMSOfficePath, a major version number, then a .0 suffix, e.g.
    ''' Software\Microsoft\Office\&lt;n&gt;.0\Excel\Options; callers supply only the number.
    ''' </summary>
    Public Const dmRegMSOfficePath = "Software\Microsoft\Office\"

    Public Const dmRegExcel = ".0\Excel"
    Public Const dmRegXLOptions = ".0\Excel\Options"

    Public Const dmRegXLInstallRoot = ".0\Excel\InstallRoot"
    Public Const dmRegAltStartup = "AltStartup"

    Public Const dmUnknownLICaption = "?"
#End Region

#Region " Formatting Constants "
    ''' <summary>
    ''' Twelve slots in blocks of four, each ordered left, top, right, bottom: weight is side + 4
    ''' and colour side + 8, so top is 1, its weight 5, its colour 9. An array bounded by
    ''' dmxlborderLAST (11) holds all twelve. These are not Excel's XlBordersIndex numbers.
    ''' </summary>
    Public Const dmxlborderLeft As Integer = 0
    Public Const dmxlborderTop As Integer = 1
    Public Const dmxlborderRight As Integer = 2
    Public Const dmxlborderBottom As Integer = 3

    Public Const dmXLBorderWeightLeft As Integer = 4
    Public Const dmXLBorderWeightTop As Integer = 5
    Public Const dmXLBorderWeightRight As Integer = 6
    Public Const dmXLBorderWeightBottom As Integer = 7

    Public Const dmXLBorderColorLeft As Integer = 8
    Public Const dmXLBorderColorTop As Integer = 9
    Public Const dmXLBorderColorRight As Integer = 10
    Public Const dmXLBorderColorBottom As Integer = 11

    Public Const dmxlborderLAST As Integer = dmXLBorderColorBottom

    Public Const dmMaxFormulaLen As Integer = 1024
    Public Const dmTristateMixed As Integer = -5002

    Public Const dmChartSheetSuffix As String = " DATA"
#End Region

#Region " Excel File Types "
    ''' <summary>
    ''' Integer forms of Excel workbook file format codes; the names say which format each is.
    ''' </summary>
    Public Const xl2003Wkb As Integer = 56
    Public Const xlXMLWkb As Integer = 51
    Public Const xlXMLWkbMacros As Integer = 52
#End Region

    ''' <summary>
    ''' Spells out the same prefix as dmSettingPPTPrefix instead of building on it, so the two
    ''' change separately.
    ''' </summary>
    Public Const smAutoColorOnEntryOn As String = "RalroMex.AutoColorOnEntry.On"

#Region " COI "
    Public Const dmUsageTypeCoiEvent = "CoiEvent"
    Public Const dmUsageActionID = "ActionID"
    Public Const dmUsageBUTTON As String = "BUTTON"
    Public Const dmUsageCOIComponent = "COIComponent"
    Public Const dmUsageSOURCE = "SOURCE"
#End Region

End Module
