Imports Microsoft.Office.Interop
Imports Xunit

' TalviDex keeps Excel and its settings in module fields (mDOM), which every test class sets: the
' classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The smart commands as the dispatcher runs them (iGlobal), on the stand-in workbook with the
''' user settings set as the settings store would give them.
''' </summary>
Public Class SmartCommandsTests
    ''' <summary>
    ''' There is a separate application for each test, because every test gets a new class instance.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _settings As New TalviDex.cUserSettings()
    Private ReadOnly _global As New TalviDex.iGlobal()

    ''' <summary>
    ''' The tests change _settings after it has been put in mDOM.UserSettings, and the commands see
    ''' those changes through that module field. Bookmarks is set to Nothing so that AddBookmark
    ''' starts with no list left from another test.
    ''' </summary>
    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim ok As Boolean
        Call New TalviDex.iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        TalviDex.mDOM.UserSettings = _settings
        TalviDex.mDOM.Bookmarks = Nothing
    End Sub

    ''' <summary>
    ''' With the multiply-by-2 adjustment, the numbers grow once per column: A1 is 10, B1 becomes 20
    ''' and C1 becomes 40. The formula =A1*3 is copied relatively, so two columns on, C2 holds
    ''' =C1*3.
    ''' </summary>
    <Fact>
    Public Sub SmartCopyRightCopiesFormulasRelativelyAndGrowsNumbersByTheOperation()
        _settings.bSmartCopyRightFormulas = True
        _settings.bSmartCopyRightValues = True
        _settings.bSmartCopyRightAdjust = True
        _settings.SmartCopyRightOp = "*"
        _settings.SmartCopyRightValue = "2"
        _sheet.Range("A1").Value = 10
        _sheet.Range("A2").Formula = "=A1*3"
        _sheet.Range("A1:C2").Select()

        _global.SmartCopyRight()

        Assert.Equal(20.0, CDbl(_sheet.Range("B1").Value))
        Assert.Equal(40.0, CDbl(_sheet.Range("C1").Value))
        Assert.Equal("=C1*3", CStr(_sheet.Range("C2").Formula))
    End Sub

    ''' <summary>
    ''' A1's value 5 is copied down. A2's text "n/a" is skipped and kept, so A3 gets the 5. The copy
    ''' stops at the SUM in A4, which keeps its formula. A5, below the sum, stays empty even though
    ''' it was selected.
    ''' </summary>
    <Fact>
    Public Sub SmartCopyDownLeavesTextAndStopsAboveTheSum()
        _settings.bSmartCopyDownValues = True
        _settings.bSmartCopyDownSkip = True
        _settings.bSmartCopyDownStopAtSum = True
        _sheet.Range("A1").Value = 5
        _sheet.Range("A2").Value = "n/a"
        _sheet.Range("A4").Formula = "=SUM(A1:A3)"
        _sheet.Range("A1:A5").Select()

        _global.SmartCopyDown()

        Assert.Equal("n/a", CStr(_sheet.Range("A2").Value))
        Assert.Equal(5.0, CDbl(_sheet.Range("A3").Value))
        Assert.Equal("=SUM(A1:A3)", CStr(_sheet.Range("A4").Formula))
        Assert.Null(_sheet.Range("A5").Value)
    End Sub

    ''' <summary>
    ''' The numbers run from 1 to 5 in steps of 2, placed across with a spacing of 2. So 1, 3 and 5
    ''' land in A1, C1 and E1, and B1 is left blank. The monthly dates start at a month's last day.
    ''' The next row gets the last day of the following, shorter month, and then the end date. A6
    ''' stays empty once the end date is reached.
    ''' </summary>
    <Fact>
    Public Sub SmartFillPutsNumbersAndDatesInTheirSpacing()
        _settings.SmartFillNumbersStartValue = 1
        _settings.SmartFillNumbersEndValue = 5
        _settings.SmartFillNumbersInterval = 2
        _settings.SmartFillNumbersSpacing = 2
        _settings.bSmartFillNumbersAcross = True
        _sheet.Range("A1").Select()
        _global.SmartFillNumbers()
        Assert.Equal({1.0, 3.0, 5.0}, {CDbl(_sheet.Range("A1").Value), CDbl(_sheet.Range("C1").Value), CDbl(_sheet.Range("E1").Value)})
        Assert.Null(_sheet.Range("B1").Value)

        _settings.SmartFillDatesSettingAvailable = True
        _settings.SmartFillDatesDateUnit = "m"
        _settings.SmartFillDatesStartDate = #1/31/2026#
        _settings.SmartFillDatesEndDate = #3/31/2026#
        _sheet.Range("A3").Select()
        _global.SmartFillDates()
        Assert.Equal(#2/28/2026#, CDate(_sheet.Range("A4").Value))
        Assert.Equal(#3/31/2026#, CDate(_sheet.Range("A5").Value))
        Assert.Null(_sheet.Range("A6").Value)
    End Sub

    ''' <summary>
    ''' A formula spacing of 2 puts a formula in every second row: B1, B3 and B5, with B2 left
    ''' blank. A reference step of 1 moves the relative A1 down one row per copy, giving A2 and then
    ''' A3. The absolute $A$1 does not move. In the transpose, copying across the columns D to F
    ''' moves the reference down the rows, so F10 reads A3.
    ''' </summary>
    <Fact>
    Public Sub SmartFormulaSpacesTheFormulasAndMovesTheReferencesByTheirOwnStep()
        _settings.SmartFmlaRowSpacingFmlaRows = 2
        _settings.SmartFmlaRowSpacingReferenceRows = 1
        _sheet.Range("B1").Formula = "=A1+$A$1"
        _sheet.Range("B1:B5").Select()
        _global.SmartFormulaRowSpacing()
        Assert.Equal("=A2+$A$1", CStr(_sheet.Range("B3").Formula))
        Assert.Equal("=A3+$A$1", CStr(_sheet.Range("B5").Formula))
        Assert.Null(_sheet.Range("B2").Value)

        _sheet.Range("D10").Formula = "=A1"
        _sheet.Range("D10:F10").Select()
        _global.SmartFormulaTranspose()
        Assert.Equal("=A3", CStr(_sheet.Range("F10").Formula))
    End Sub

    ''' <summary>
    ''' Bookmarking B2 a second time does not add a third entry. The existing entry becomes the
    ''' current one, so the tracker is 1 while C3 stays at position 2.
    ''' </summary>
    <Fact>
    Public Sub ABookmarkedPlaceIsKeptOnceAndBecomesTheCurrentOne()
        _sheet.Range("B2").Select()
        _global.AddBookmark()
        _sheet.Range("C3").Select()
        _global.AddBookmark()
        _sheet.Range("B2").Select()
        _global.AddBookmark()

        Assert.Equal(2, TalviDex.mDOM.Bookmarks.Count)
        Assert.Equal(1, TalviDex.mDOM.BookmarkTracker)
        Assert.Equal("$C$3", CType(TalviDex.mDOM.Bookmarks(2), TalviDex.cBookmark).Name)
    End Sub

    ''' <summary>
    ''' The info array has 15 entries. The cycle stored as MyStyleToggle2 is at index 1, holding the
    ''' cycle's name and the friendly names of its styles in order. ApplySmartCycleStyle(2, 2) then
    ''' gives A1 the second style's number format, "0.0%".
    ''' </summary>
    <Fact>
    Public Sub ACustomSmartCycleListsItsStylesAndAppliesTheChosenOne()
        Dim cycle As New TalviDex.cStyleToggle("Margins", DMVBLibB.iEnum.ConstAccessLevel.UserLevel)
        cycle.Styles.Add(NumberStyle("Whole", "0"))
        cycle.Styles.Add(NumberStyle("Percent", "0.0%"))
        _settings.MyStyleToggle2 = cycle
        _sheet.Range("A1").Select()

        Dim info = CType(_global.CustomSmartCycleInfo(), Object())
        _global.ApplySmartCycleStyle(2, 2)

        Assert.Equal(15, info.Length)
        Assert.Equal("Margins", CStr(CType(info(1), Object())(0)))
        Assert.Equal({"Whole", "Percent"}, CType(CType(info(1), Object())(1), String()))
        Assert.Equal("0.0%", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    ''' <summary>
    ''' ToggleMenu returns its elements without a single root, so the result is wrapped in
    ''' &lt;menu&gt; before it is parsed. Each setting value becomes the label of one button. Every
    ''' Action element carries the same action ID built from the toggle's name.
    ''' </summary>
    <Fact>
    Public Sub AToggleMenuHasOneButtonAnEntryRunningTheToggle()
        Dim colors As New TalviDex.cLongToggle()
        colors.Settings.Add(255)
        colors.Settings.Add(65280)
        _settings.MyColorToggle5 = colors

        Dim menu = Xml.Linq.XElement.Parse("<menu>" & _global.ToggleMenu("MyColorToggle5") & "</menu>")

        Assert.Equal({"255", "65280"}, menu.Elements("button").Select(Function(b) b.Attribute("label").Value).ToArray())
        Assert.All(menu.Descendants("Action"), Sub(a) Assert.Equal("RalroMexExcel.ApplyMyColorToggle5", a.Attribute("ActionID").Value))
    End Sub

    ''' <summary>
    ''' "Rate" is a piece of the formula but gives no range, so three precedents are returned, in
    ''' the order they appear. References without a sheet name resolve on the sheet of the formula's
    ''' cell, A5. The quoted sheet name resolves to the sheet added here. C1:C3 comes back as one
    ''' absolute range.
    ''' </summary>
    <Fact>
    Public Sub SmartPrecedentsTraceTheReferencesOfTheFormulaOnTheirSheets()
        Dim other = CType(_excel.ActiveWorkbook.Worksheets.Add(), Excel.Worksheet)
        other.Name = "Other Sheet"
        Dim pieces() As GaldaTro.iFormula.FmlaPiece = Nothing
        GaldaTro.iFormula.ParseCellFormula("=A1+'Other Sheet'!B2*SUM(C1:C3)+Rate", pieces, False, False)

        Dim precedents = TalviDex.mSmartCommands.PrecedentRanges(_sheet.Range("A5"), pieces)

        Assert.Equal({"A1", "'Other Sheet'!B2", "C1:C3"}, precedents.Select(Function(p) p.Key.ThePiece).ToArray())
        Assert.Equal({_sheet.Name, "Other Sheet", _sheet.Name}, precedents.Select(Function(p) CStr(p.Value.Worksheet.Name)).ToArray())
        Assert.Equal("$C$1:$C$3", CStr(precedents(2).Value.Address))
    End Sub

    ''' <summary>
    ''' Highlighting C5 selects all of row 5 together with all of column C, while C5 stays the
    ''' active cell. Removing the highlight selects C5 alone again.
    ''' </summary>
    <Fact>
    Public Sub TheHighlighterCrossesAPrecedentWithItsRowAndColumnAndThenSelectsItAgain()
        Assert.True(TalviDex.CellHighlighter.TryHighlightRange(_sheet.Range("C5")))

        Assert.Equal("$5:$5,$C:$C", CStr(DirectCast(_excel.Selection, Excel.Range).Address))
        Assert.Equal("$C$5", CStr(_excel.ActiveCell.Address))

        TalviDex.CellHighlighter.RemoveHighlightAndRestoreSelection()
        Assert.Equal("$C$5", CStr(DirectCast(_excel.Selection, Excel.Range).Address))
    End Sub

    ''' <summary>
    ''' Only row 2 of A1:A3 is hidden. With the prompt answered yes, UnhideRangeIfDesired returns
    ''' True and row 2 is shown. Row 1 was never hidden, so the rehide does not hide it.
    ''' </summary>
    <Fact>
    Public Sub UnhidingARangeShowsItsHiddenRowsWhenOnlySomeOfThemAreHiddenAndRehidingLeavesTheVisibleOnes()
        _sheet.Rows(2).Hidden = True
        Dim helper As New AlwaysUnhidingHelper()

        Assert.True(helper.UnhideRangeIfDesired(_sheet.Range("A1:A3")))
        Assert.False(CBool(_sheet.Rows(2).Hidden))

        helper.RehideUnhiddenItemsIfDesired()
        Assert.False(CBool(_sheet.Rows(1).Hidden))
    End Sub

    ''' <summary>Answers the unhide and rehide prompts with yes, as the remembered answers do.</summary>
    Private Class AlwaysUnhidingHelper
        Inherits TalviDex.SmartAuditing.HiddenTypeHelper
        ''' <summary>
        ''' The setter drops the value, so the answer stays yes even if the helper tries to store
        ''' another one.
        ''' </summary>
        Friend Overrides Property AlwaysUnhideHidden As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Friend Overrides Property AlwaysRehideUnhidden As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Every bTrans flag is True, so applying this style changes only the number format. The tests
    ''' can therefore compare NumberFormat alone.
    ''' </summary>
    Private Shared Function NumberStyle(vName As String, vFormat As String) As TalviDex.cStyle
        Return New TalviDex.cStyle With {.FriendlyName = vName, .NumberFormat = vFormat, .bTransFontSetting = True, .bTransFontSize = True,
            .bTransFontStyle = True, .bTransUnderline = True, .bTransFontColor = True, .bTransStrikeThrough = True, .bTransCellColor = True,
            .bTransHorizontalAlignment = True, .bTransVerticalAlignment = True, .bTransOrientation = True, .bTransIndents = True,
            .bTransShrinkToFit = True, .bTransWrapText = True, .bTransBorders = True}
    End Function
End Class
