Imports EvtaTra.Utilities
Imports iFormula = GaldaTro.iFormula
Imports iRange = GaldaTro.iRange
Imports BelreVo.Utilities.Office.Excel
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' A class that will keep track of the progress of AutoColor.
''' </summary>
Partial Public Class iAutoColor
    Private Const gAutoColorRangeDisplayName As String = "AutoColor "
    Private Const gNoAutoColorSmartCycleName As String = "No AutoColor"
    Private Const AutoColorSelectionName As String = "AutoColor Selection"
    Private Const AutoColorSheetName As String = "AutoColor Sheet"
    Private Const AutoColorWorkbookName As String = "AutoColor Workbook"
    Private Const AutoColorSelectionActionId As String = "RalroMexExcel.AutoColorSelection"
    Private Const AutoColorSheetActionId As String = "RalroMexExcel.AutoColorSheet"
    Private Const AutoColorWorkbookActionId As String = "RalroMexExcel.AutoColorWorkbook"
    Private Const NumberOfCellsTimingStatName As String = "numberOfCellsColored"

    'For showing a progress bar
    Private Progress As Integer
    Private ProgressInterval As Integer
    Private Cancelled As Boolean


#Region "handling autocolor on entry"

    ''' <summary>
    ''' AutoColor the input cell immediately following entry.
    ''' </summary>
    Public Sub AutoColorOnEntry(ByVal entryRange As Excel.Range, Optional ByVal colorSettings As iColorSettingsCache = Nothing)
        ' Any failure is logged and swallowed, so typing into a cell never fails because of
        ' AutoColor.
        Try
            If entryRange IsNot Nothing Then

                'Figure out target and formula of target for AutoColor
                Dim target As AutoColorTarget = New AutoColorDirectTarget(entryRange.Cells(1, 1))

                ' A cache passed by the caller is reused, so the settings are not reloaded for
                ' every entry.
                colorSettings = If(colorSettings, New iColorSettingsCache())
                ' Entry coloring passes False, so a font colour the user chose to ignore is not
                ' checked here, unlike other callers that pass True.
                Dim newColor? = DetermineFontColorOfTarget(target, colorSettings, False)
                If newColor.HasValue Then
                    ' The colour is decided from the top-left cell only but is applied to the
                    ' whole entry range.
                    FontColorApplier.Invoke(entryRange, newColor.Value)
                End If
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Given an AutoColorTarget determine what its font color should be, per
    ''' settings in colorSettings.
    ''' </summary>
    ''' <returns>null if the target shouldn't be colored for any reason, such as
    ''' it is empty, a text cell without text coloring enabled, user has manually changed the font color
    ''' of the target to red or silver, etc. Returns the font color to use if one should be applied.</returns>
    Friend Overridable Function DetermineFontColorOfTarget(target As AutoColorTarget,
                                                           colorSettings As iColorSettingsCache,
                                                           respectUserIgnoredTargets As Boolean) As Integer?
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        If colorSettings Is Nothing Then
            Throw New ArgumentNullException("colorSettings")
        End If
        ' Checked before anything else, so an empty cell is never coloured, even when it holds a
        ' hyperlink.
        If target.IsSourceEmpty Then
            ' Don't color cells which are empty or otherwise empty to keep
            ' people from getting confused when they have little triangles all
            ' over the place but they don't see anything.
            Return Nothing
        End If


        Dim cellFormula As RangeFormula = target.FormulaForAutoColor

        ' This runs before every colour rule, so an ignored font colour wins even over BelreVo
        ' formulas and hyperlinks.
        If respectUserIgnoredTargets AndAlso IsTargetUserIgnored(target, colorSettings) Then
            Return Nothing
        End If

        'Rule 0 If AutoColor is enabled for BelreVo Functions and the formula has a BelreVo Function return early.
        If colorSettings.GetAutoColorBelreVoFormula AndAlso HasBelreVoFormulas(cellFormula) Then
            ' Rule 0 comes before the hyperlink rule, so a BelreVo formula that also carries a
            ' link gets the BelreVo colour.
            Return colorSettings.GetOtherBelreVoFormulaColor
        End If

        'Rule 1 If cell contains something that looks like a hyperlink return right away. Hyperlink has the highest precedent.
        If colorSettings.GetAutocolorHyperLinks Then
            Dim linkItemInfo As DMInterfaces.ILinkItemInfo = LinkItemInfoGetter(target.Cell)
            ' Context comments or context links take precedence over plain links.
            If linkItemInfo Is Nothing Then
                ' No link info available; fall through to the remaining rules.
            ElseIf linkItemInfo.HasContextComments OrElse linkItemInfo.HasContextLinks Then
                Return colorSettings.GetContextLinkColor
            ElseIf linkItemInfo.HasLinks Then
                Return colorSettings.GetHyperlinkColor
            End If
        End If

        ' Text and date cells are filtered only after Rules 0 and 1, so they still get BelreVo or
        ' hyperlink colours when text or date coloring is off.
        If Not ShouldColorCellType(CellTypeGetter(target.Cell), colorSettings) Then
            Return Nothing
        End If

        ' A constant with no leading "=" gets the input colour whatever it refers to.
        If Not iFormula.IsFormulaEquation(cellFormula) Then
            'not an equation
            Return colorSettings.GetInputColor
        Else
            'equation
            'Rule 2 If the cell contains a formula that has constants as well as Cell References and workbook links, return the partial input color
            'It would have already returned the regular input color if it didn't contain cell references or workbook links.
            'Rule 3 if the cell contains a formula that contains constants as well as Sheet/Workbook links color with pink
            'Rule 4 if the cell contains a formula that contains constant as well as other sheet cell references color with pink

            'Find if the cellFormula contains constants as well as cell references, workbook links, sheet links 
            Dim vFormula As Object = Mid(cellFormula, 2)

            Dim FmlaPieces() As iFormula.FmlaPiece = Nothing
            Dim thisFormula As String = cellFormula.ToString()
            iFormula.ParseCellFormula(thisFormula, FmlaPieces, False, False)

            Dim containsSimpleInputs As Boolean = False
            Dim containsReferences As Boolean = False
            DoPiecesContainInputsOrReferences(FmlaPieces, containsSimpleInputs, containsReferences)

            'Found something that requires partial input color.
            'Constants as well as References
            If containsSimpleInputs AndAlso containsReferences Then
                ' A formula holding both constants and references that matches
                ' HasStandardErrorFormula skips the partial-input colour and falls through to the
                ' link rules below.
                If Not HasStandardErrorFormula(vFormula) Then
                    Return colorSettings.GetPartialInputColor
                End If
            ElseIf containsSimpleInputs AndAlso Not containsReferences Then
                'The formulas only constants and no reference
                Return colorSettings.GetInputColor
            End If

            'If it got to this point then the cell is a formula and contains only reference and operations. 
            'Find if the equations referenced to another sheet/workbook and color with input pink.


            'Rule 3 if the cell contains external links color with pink
            If DMVBLibB.iString.InStrNotWithinChr(1, vFormula, "]", """") > 0 Then
                ' The "]" and "!" searches ignore text inside double quotes, so a string literal
                ' such as "a!b" does not count as a link. The workbook test must come first: an
                ' external reference such as [Book.xlsx]Sheet1!A1 also contains "!" and would
                ' otherwise get the sheet-link colour.
                Return colorSettings.GetWkbLinkColor
            End If

            'Rule 4 if the cell contains other sheet links color with pink
            If DMVBLibB.iString.InStrNotWithinChr(1, vFormula, "!", """") > 0 Then
                ' An unquoted "!" here means a reference to another sheet in the same workbook.
                Return colorSettings.GetWksLinkColor
            End If

            'Rule 5 the formula contains only cell references and operations
            Return colorSettings.GetFormulaColor
        End If

    End Function

    ''' <summary>
    ''' The dummy number colour is always treated as ignored, without consulting the FastTrack
    ''' product. If that product or its UndoRedo interface is missing, nothing else is ignored and
    ''' coloring goes ahead.
    ''' </summary>
    Friend Function IsTargetUserIgnored(target As AutoColorTarget, colorSettings As iColorSettingsCache) As Boolean
        Dim fontColor As Integer = target.SourceFontColor
        If fontColor = colorSettings.GetDummyNumberColor Then
            'Each module only fast-tracks the autocolor codes that it needs. In particular the
            'CDNativeCore code cannot count on UndoRedo being defined. See issue 82353 for an
            'example of what happens if it isn't (which has greater potential of causing problems
            'in modules with less mature versions of FastTrackXL code).
            Return True
        End If
        'Obtain the UndoRedoIF only if fontColor isn't ambiguous
        Dim fastTrackXLProduct As iXLLibProduct = XLLibProductFastTrackXL
        If fastTrackXLProduct Is Nothing Then
            Logger.LogError("AutoColor operation run before FactTrack initialization.")
            ' The warning is logged only when the font colour is not 0.
            If fontColor <> 0 Then
                Logger.LogWarning("Cells with 'No Autocolor' format applied may be AutoColored.")
            End If
        ElseIf fastTrackXLProduct.UndoRedoIF Is Nothing Then
            Logger.LogError("UndoRedo interface not set on FastTrack product in XLLib.")
        ElseIf fastTrackXLProduct.UndoRedoIF.DoNotAutoColor(fontColor) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Both flags are reset first; with no pieces both stay False. Numbers 1 and 0 are not counted
    ''' as inputs, so =A1*1 and =A1+0 have references but no inputs and keep a link or formula
    ''' colour, while =A1*2 has both and gets the partial-input colour.
    ''' </summary>
    Friend Shared Sub DoPiecesContainInputsOrReferences(formulaPieces As IEnumerable(Of iFormula.FmlaPiece), ByRef rContainsInputs As Boolean, ByRef rContainsReferences As Boolean)
        rContainsInputs = False
        rContainsReferences = False
        For Each thePiece As iFormula.FmlaPiece In formulaPieces
            ' AndAlso binds tighter than OrElse, so this reads: text, or (a value other than 1 and
            ' 0).
            If thePiece.IsSimpleText OrElse
                thePiece.IsValue AndAlso CDbl(thePiece.ThePiece) <> 1 AndAlso CDbl(thePiece.ThePiece) <> 0 Then
                'If the cell contains a text constant or a number that is something other than 1 or 0 then it atleast has a user defined input 
                rContainsInputs = True
            ElseIf thePiece.IsRange OrElse thePiece.IsObjectKey Then
                ' Object keys count as references just like ranges.
                rContainsReferences = True
            End If
            If rContainsInputs AndAlso rContainsReferences Then
                Return 'When both found we don't need to scan any further
            End If
        Next
    End Sub

    ''' <summary>
    ''' Leading "/" and "-" are stripped and the result is lower-cased, so "/Automation", "-a" and
    ''' "A" all match. The Boolean result is returned boxed as Object.
    ''' </summary>
    Private Function IsArgumentInList(vList As List(Of String), vArgument As String) As Object
        Dim vArg As Object = vArgument.TrimStart("/"c, "-"c).ToLower

        Return vList.Contains(CStr(vArg))
    End Function

    Private Function GetLinkItemInfo(cell As Excel.Range) As DMInterfaces.ILinkItemInfo
        Dim xLinkProduct As iXLLibProduct = XLLibProductXLink
        If xLinkProduct Is Nothing OrElse xLinkProduct.UndoRedoIF Is Nothing Then
            Return Nothing
        End If
        Dim linkItemInfo As DMInterfaces.ILinkItemInfo = TryCast(xLinkProduct.UndoRedoIF.GetRangeLinkItemInfo(cell), DMInterfaces.ILinkItemInfo)
        If linkItemInfo Is Nothing Then
            Logger.LogError("Failed to obtain link item info from cell")
        End If
        Return linkItemInfo
    End Function

    ''' <summary>
    ''' Only text and date, date-time or time cells can be excluded; every other cell type is always
    ''' coloured.
    ''' </summary>
    Friend Shared Function ShouldColorCellType(cellType As iXLLibConst.DMCellType, colorSettings As iColorSettingsCache) As Boolean
        Select Case cellType
            Case iXLLibConst.DMCellType.CellText
                If Not colorSettings.GetAutocolorText Then
                    Return False
                End If
                Exit Select
            Case iXLLibConst.DMCellType.CellDate,
                 iXLLibConst.DMCellType.CellDateTime,
                 iXLLibConst.DMCellType.CellTime
                If Not colorSettings.GetAutocolorDates Then
                    Return False
                End If
                Exit Select
        End Select

        Return True
    End Function

    ''' <summary>
    ''' True only when both an automation and an embedding argument appear, in any order. Any error,
    ''' including an unparsable registry value, returns False.
    ''' </summary>
    Private Function IsInEmbeddedModeWithAutomationOff() As Boolean
        Try
            'Section added per bug 18838 to enable autocolor in embedded mode.
            If CBool(mDOM.AutoColorProduct.DMProductGetRegKeyValueStr("DisableEmbeddedAutoColor", False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER)) Then
                Return False
            End If
            Dim vCommandLineArg As String()
            vCommandLineArg = System.Environment.GetCommandLineArgs

            If vCommandLineArg Is Nothing OrElse vCommandLineArg.Length = 0 Then
                Return False
            End If

            Dim vLabels As New List(Of String)(New String() {"a", "automation"})
            Dim vEmbedding As New List(Of String)(New String() {"e", "embed", "embedded", "embedding"})
            Dim vAutomation As Boolean = False    'Automation command line argument pattern /automation or /a
            Dim vEmbed As Boolean = False         'Embedding command line argument pattern /embed or /e

            For Each vItem As String In vCommandLineArg
                vAutomation = vAutomation OrElse CBool(IsArgumentInList(vLabels, vItem))
                vEmbed = vEmbed OrElse CBool(IsArgumentInList(vEmbedding, vItem))

                If vAutomation AndAlso vEmbed Then
                    Return True        'If both automation and embedding arguments found no need for the rest of the loop
                End If
            Next

            Return False
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hooks up the ActionXls object to run AutoColor on CellEntry when enabled.
    ''' </summary>
    Public Sub InitializeAutoColorOnEntry(ByVal vHostApp As Excel.Application)

        SetupAutoColorOn(vHostApp)

    End Sub
#End Region

    ''' <summary>
    ''' Whether the formula calls one of BelreVo's data functions (FDS(, FDSC(, ... ; the ^= and ^%
    ''' markers), in any case.
    ''' </summary>
    Friend Shared Function HasBelreVoFormulas(vFormula As String) As Boolean
        If String.IsNullOrEmpty(vFormula) Then Return False
        Return dmDefaultExternalLinkFunctions.Any(Function(f) vFormula.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' Whether the formula (after its "=") only guards references against errors the standard
    ''' way, IFERROR(..., constant) or IF(ISERROR(...), constant, ...): its constant is then no input.
    ''' </summary>
    Friend Shared Function HasStandardErrorFormula(vFormula As String) As Boolean
        Dim text = If(vFormula, "").TrimStart().ToUpperInvariant()
        Return text.StartsWith("IFERROR(") OrElse text.StartsWith("IF(ISERROR(") OrElse text.StartsWith("IF(ISERR(") OrElse text.StartsWith("IFNA(")
    End Function

    ''' <summary>
    ''' Sets Excel's OnEntry macro to the library's (DMOnEntry_NET, which calls mDOM.DMOnEntry) while
    ''' AutoColor on entry is on (the AutoColor product's SetDMOnEntry), else clears it.
    ''' </summary>
    Private Sub SetupAutoColorOn(ByVal vHostApp As Excel.Application)
        Try
            Dim onEntry As Boolean = mDOM.oDMVBLib.iString.ConvertToBool(mDOM.AutoColorProduct.DMProductGetRegKeyValueStr(dmRegSetDMOnEntry, False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER))
            vHostApp.OnEntry = If(onEntry, dmOnEntryFunction, "")
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether AutoColor should add color to sheets or workbooks when opened.
    ''' </summary>
    Public ReadOnly Property AutoColorOn() As Boolean
        Get
            ' The registry is read on every access; the value is not cached.
            Return CBool(mDOM.AutoColorProduct.DMProductGetRegKeyValue("On", False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER))
        End Get
    End Property

    Private ReadOnly Property XLLibProductXLink() As iXLLibProduct
        Get
            ' Returns Nothing when no XLink product is registered.
            If mDOM.XLLibProducts.Contains(mDOM.oDMVBLib.iConst.dmProductCodeNamesXLink) Then
                Return CType(mDOM.XLLibProducts.Item(mDOM.oDMVBLib.iConst.dmProductCodeNamesXLink), iXLLibProduct)
            End If
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property XLLibProductFastTrackXL() As iXLLibProduct
        Get
            ' A test product set through TestXLLibProductFastTrackXL replaces the registered one.
            If TestXLLibProductFastTrackXL IsNot Nothing Then
                Return TestXLLibProductFastTrackXL
            End If
            If mDOM.XLLibProducts.Contains(mDOM.oDMVBLib.iConst.dmProductNamesFastTrackXL) Then
                Return CType(mDOM.XLLibProducts.Item(mDOM.oDMVBLib.iConst.dmProductNamesFastTrackXL), iXLLibProduct)
            End If
            Return Nothing
        End Get
    End Property

#Region "Testing hooks"
    Friend Delegate Function LinkItemInfoGetterDelegate(range As Excel.Range) As DMInterfaces.ILinkItemInfo

    Friend Property TestLinkItemInfoGetter As LinkItemInfoGetterDelegate
    ''' <summary>
    ''' Each getter below returns the test delegate when one is set, and otherwise the production
    ''' method.
    ''' </summary>
    Private ReadOnly Property LinkItemInfoGetter As LinkItemInfoGetterDelegate
        Get
            If TestLinkItemInfoGetter IsNot Nothing Then
                Return TestLinkItemInfoGetter
            End If
            Return AddressOf GetLinkItemInfo
        End Get
    End Property

    Friend Property TestCellTypeGetter As iRange.CellTypeGetter
    Private ReadOnly Property CellTypeGetter As iRange.CellTypeGetter
        Get
            If TestCellTypeGetter IsNot Nothing Then
                Return TestCellTypeGetter
            End If
            Return AddressOf mDOM.oRange.CellType
        End Get
    End Property

    Friend Property TestFontColorApplier As iRange.FontColorApplier
    Private ReadOnly Property FontColorApplier As iRange.FontColorApplier
        Get
            If TestFontColorApplier IsNot Nothing Then
                Return TestFontColorApplier
            End If
            Return AddressOf mDOM.oRange.ApplyFontColor
        End Get
    End Property

    Friend Property TestXLLibProductFastTrackXL As iXLLibProduct
#End Region
End Class
