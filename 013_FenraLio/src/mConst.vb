''' <summary>
''' Holds the application-wide constants: product and registry names, the status-bar instruction
''' texts for each navigation mode, and the modifier-key masks. It also holds the highlight colours
''' as mshtml colour strings and the enums for find selection, navigation instructions and
''' navigation mode. The colour strings are computed once, from private Color fields, when the
''' module is first used.
''' </summary>
Public Module mConst

    Public Const dmCompany As String = "RalroMex"
    Public Const dmProductName As String = "SourceDocumentManager"
    Public Const dmProductFullName As String = "RalroMex SourceDocumentManager"
    Public Const dmProductCodeName As String = "SourceDocumentManager"
    Public Const dmPlainCaption As String = "BelreVo"
    Public Const dmClientProdID As String = "EC88AF69-9DC2-4EC6-9FCE-5C0188529DEE"
    Public Const dmRegKeySoftware As String = "SOFTWARE"
    ''' <summary>
    ''' The registry paths nest: the product key is the company key plus one more segment, which is
    ''' the software root plus further segments. Changing one segment means changing each longer
    ''' path that repeats it.
    ''' </summary>
    Public Const dmRegKeyCompany As String = "SOFTWARE\BelreVo\RalroMex"
    Public Const dmRegKeyProductCodeName As String = "SOFTWARE\BelreVo\RalroMex\SourceDocumentManager"

    Public Const dmBuildMonth As Short = 6
    Public Const dmBuildDay As Short = 18
    Public Const dmBuildYear As Short = 2007
    Public Const dmExpirationMonth As Short = 6
    Public Const dmExpirationDay As Short = 31
    Public Const dmExpirationYear As Short = 2009
    ''' <summary>
    ''' Upper limit on the length of a numeric value, counted in characters.
    ''' </summary>
    Public Const dmMaxNumericLength As Short = 15
    Public Const dmTrialPeriod As Integer = 60
    Public Const dmUpdateInterval As Integer = 30

    Public Const gcDefaultHomePage As String = "www.belrevo.com/files/sourcedocumentbrowser/index2.htm"

    Public Const dmNavInstrxNone As String = "Done"
    Public Const dmNavInstrxAnalysingDoc As String = "ANALYZING DOCUMENT...    Please wait..."
    Public Const dmNavInstrxSearching As String = "SEARCHING...    Please wait..."
    Public Const dmNavInstrxTable As String = "Table Mode: Use UP/DOWN ARROW to search for important tables. Use CTRL UP/DOWN to search through all tables. RIGHT ARROW will select cells"
    Public Const dmNavInstrxRow As String = "Row Mode: Use UP/DOWN ARROW to select a row, RIGHT ARROW to select cells"
    Public Const dmNavInstrxCell As String = "Cell Mode: Use UP/DOWN/LEFT/RIGHT ARROW to select a cell"
    Public Const dmNavInstrxText As String = "Paragraph Mode: Use UP/DOWN ARROW to search for important paragraphs. Hold CTRL UP/DOWN to search through all paragraphs. LEFT/RIGHT ARROW will select a value within"
    Public Const dmNavInstrxMouseMove As String = "Click a highlighted item to select or make a selection on your own"

    Public Const dmXMLVersionXLinkDoc As String = "318AEDCB-A518-4893-9E00-1DA7A7494489"
    Public Const dmSourceLinkID As String = "DMSOURCELINK"

    ''' <summary>
    ''' These are bit flags. Ctrl+Shift is 3, which is Shift (1) Or Ctrl (2), so a combined mask can
    ''' be tested with And against either single mask.
    ''' </summary>
    Public Const dmKeyMaskNone As Integer = 0
    Public Const dmKeyMaskShift As Integer = 1
    Public Const dmKeyMaskCtrl As Integer = 2
    Public Const dmKeyMaskCtrlShift As Integer = 3

    ''' <summary>
    ''' Message shown when a selection cannot be turned into a link.
    ''' </summary>
    Public Const dmNoValidLink As String = "A valid link could not be created based on your selection.  Please note that this could be due to your current settings under the General tab of the BelreVo Options form.  Please make a new selection and/or change your settings and try again."

    ''' <summary>
    ''' These short key names are plain strings, so any stored data that uses them keeps depending
    ''' on the exact spelling.
    ''' </summary>
    Public Const dmDimHTMLElemTagName As String = "Tag"
    Public Const dmDimHTMLElemTagIdx As String = "Idx"
    Public Const dmDimHTMLTRTxtStart As String = "Beg"
    Public Const dmDimHTMLTRTxtLen As String = "Len"

    Public Const dmWinClassIEPage As String = "Internet Explorer_Server"
    Public Const dmWinClassShellDocObjView As String = "Shell DocObject View"

    Public Const dmRegTempCache As String = "TempCache"
    Public Const dmTreeRegBackSlash As String = "%SLASH%"

    ''' <summary>
    ''' These Color fields must stay above the strings built from them. Module fields are
    ''' initialised in declaration order, and a colour read before its own initialiser runs is still
    ''' Color.Empty.
    ''' </summary>
    Private Yellow1At50Percent As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 255, 128)
    Private Orange1At50Percent As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 204, 128)
    Private Purple2At25Percent As System.Drawing.Color = System.Drawing.Color.FromArgb(230, 205, 217)
    Private Green3At25Percent As System.Drawing.Color = System.Drawing.Color.FromArgb(204, 229, 191)

    ''' <summary>
    ''' Each highlight colour is turned into text once, at module initialisation. Changing the Color
    ''' fields later does not update these strings.
    ''' </summary>
    Public dmSearchTermHighlightColor As String = MshtmlColorString(Yellow1At50Percent)
    Public dmSearchTermSelectColor As String = MshtmlColorString(Orange1At50Percent)
    Public dmNumberHoverColor As String = MshtmlColorString(Purple2At25Percent)
    Public dmSelectionColor As String = MshtmlColorString(Green3At25Percent)
    ''' <summary>
    ''' Keyword highlighting uses a named colour rather than a hex string.
    ''' </summary>
    Public dmKeywordColor As String = "red"

    ''' <summary>
    ''' ToArgb packs alpha into the top byte, and Substring(2) drops the first two hex characters.
    ''' For an eight-digit AARRGGBB string, such as FFFFFF80 for (255,255,128), this leaves FFFF80.
    ''' The Object result is converted to String on assignment.
    ''' </summary>
    Private Function MshtmlColorString(ByVal vColor As System.Drawing.Color) As Object
        Return GlobalExtensions.ToHexString(vColor.ToArgb).Substring(2)
    End Function

    Public Enum dmFindSelectMode
        dmSelectNone
        dmSelectOne
        dmSelectAll
    End Enum

    Public Enum dmNavInstructions
        dmNavNone
        dmNavAnalyzing
        dmNavSearching
        dmNavNoneFound
        dmNavTable
        dmNavRow
        dmNavCell
        dmNavText
        dmNavMouseMove
    End Enum

    Public Enum dmNavigationMode
        dmNone
        dmTable
        dmRow
        dmCell
        dmText
        dmColumn
    End Enum

End Module
