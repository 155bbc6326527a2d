Imports Microsoft.Office.Interop
Imports TalviDex
Imports Xunit

''' <summary>
''' The toolbar commands that the dispatcher hands on to TalviDex's iGlobal, on the stand-in Excel.
''' </summary>
Public Class ToolbarCommandsTests
    ''' <summary>
    ''' There is a separate application for each test, because every test gets a new class instance.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _book As Excel.Workbook
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _global As New iGlobal()

    ''' <summary>
    ''' ErrorMsg "0" becomes the fallback in the IFERROR that CheckForErrors writes.
    ''' bSameNumFormatOnIncDecDecimal starts True for the decimal test, which turns it off partway
    ''' through.
    ''' </summary>
    Public Sub New()
        _book = _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim ok As Boolean
        Call New iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        mDOM.UserSettings = New cUserSettings With {.ErrorMsg = "0", .bUseIfError = True, .bSameNumFormatOnIncDecDecimal = True}
    End Sub

    ''' <summary>
    ''' A style that sets only the number format; everything else is transparent.
    ''' </summary>
    Private Shared Function NumberStyle(vName As String, vFormat As String) As cStyle
        Return New cStyle With {.FriendlyName = vName, .NumberFormat = vFormat, .bTransFontSetting = True, .bTransFontStyle = True,
            .bTransFontSize = True, .bTransUnderline = True, .bTransFontColor = True, .bTransCellColor = True, .bTransHorizontalAlignment = True,
            .bTransVerticalAlignment = True, .bTransOrientation = True, .bTransIndents = True, .bTransShrinkToFit = True,
            .bTransWrapText = True, .bTransStrikeThrough = True, .bTransBorders = True}
    End Function

    ''' <summary>
    ''' There are two bookmarks, each on its own sheet, and the tracker starts at 1. NextBookmark
    ''' activates the second sheet and selects C3. The next call wraps round to B2, and PrevBookmark
    ''' goes back to C3. After ClearBookmarks there is nothing to visit, so the selection stays at
    ''' C3.
    ''' </summary>
    <Fact>
    Public Sub BookmarksAreVisitedInTurnBothWaysAndCleared()
        Dim second As Excel.Worksheet = _book.Worksheets.Add(After:=_sheet)
        mDOM.Bookmarks = New Collection From {
            New cBookmark With {.Wkb = _book, .SheetName = _sheet.Name, .Name = "$B$2"},
            New cBookmark With {.Wkb = _book, .SheetName = second.Name, .Name = "$C$3"}}
        mDOM.BookmarkTracker = 1

        _global.NextBookmark()
        Assert.Equal(second.Name, CType(_excel.ActiveSheet, Excel.Worksheet).Name)
        Assert.Equal("$C$3", CType(_excel.Selection, Excel.Range).Address)
        _global.NextBookmark()
        Assert.Equal("$B$2", CType(_excel.Selection, Excel.Range).Address)
        _global.PrevBookmark()
        Assert.Equal("$C$3", CType(_excel.Selection, Excel.Range).Address)

        _global.ClearBookmarks()
        _global.NextBookmark()
        Assert.Equal("$C$3", CType(_excel.Selection, Excel.Range).Address)
    End Sub

    ''' <summary>
    ''' The sheet order is _sheet, hidden, last. From _sheet, the next visible sheet is last. Going
    ''' on from last wraps to _sheet, and going back from _sheet wraps to last.
    ''' </summary>
    <Fact>
    Public Sub TheWorksheetLoopSkipsHiddenSheetsAndGoesRound()
        Dim hidden As Excel.Worksheet = _book.Worksheets.Add(After:=_sheet)
        Dim last As Excel.Worksheet = _book.Worksheets.Add(After:=hidden)
        hidden.Visible = Excel.XlSheetVisibility.xlSheetHidden
        _sheet.Activate()

        _global.NextWorksheetLoop()
        Assert.Equal(last.Name, CType(_excel.ActiveSheet, Excel.Worksheet).Name)
        _global.NextWorksheetLoop()
        Assert.Equal(_sheet.Name, CType(_excel.ActiveSheet, Excel.Worksheet).Name)
        _global.PrevWorksheetLoop()
        Assert.Equal(last.Name, CType(_excel.ActiveSheet, Excel.Worksheet).Name)
    End Sub

    ''' <summary>
    ''' A1 starts with a format matching neither style, so the first press gives the first style,
    ''' Dollars. The next press gives Cents, and the third wraps back to Dollars.
    ''' </summary>
    <Fact>
    Public Sub AStyleToggleGivesTheStyleAfterTheOneTheCellHas()
        Dim styles As New cStyles()
        styles.Add(NumberStyle("Dollars", "$#,##0"))
        styles.Add(NumberStyle("Cents", "$#,##0.00"))
        mDOM.UserSettings.CurrencyStyleToggle = New cStyleToggle("Currency", DMVBLibB.iEnum.ConstAccessLevel.Public, styles)
        _sheet.Range("A1").Select()

        _global.ApplyStyleToggle("CurrencyStyleToggle")
        Assert.Equal("$#,##0", CStr(_sheet.Range("A1").NumberFormat))
        _global.ApplyStyleToggle("CurrencyStyleToggle")
        Assert.Equal("$#,##0.00", CStr(_sheet.Range("A1").NumberFormat))
        _global.ApplyStyleToggle("CurrencyStyleToggle")
        Assert.Equal("$#,##0", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    ''' <summary>
    ''' A1's 0.0% matches the user style "Percent", and that style is carried to both B1 and B2.
    ''' C1's format matches no user style, so pasting it to D1 gives the DMPaintbrushStyle format,
    ''' 0.00x.
    ''' </summary>
    <Fact>
    Public Sub ThePaintbrushCarriesTheUserStyleOfOneCellToAnother()
        mDOM.UserSettings.Styles.Add(NumberStyle("Percent", "0.0%"))
        mDOM.UserSettings.DMPaintbrushStyle = NumberStyle("Paintbrush", "0.00x")
        _sheet.Range("A1").NumberFormat = "0.0%"

        _sheet.Range("A1").Select()
        _global.GetDMPaintbrush()
        _sheet.Range("B1:B2").Select()
        _global.ApplyDMPaintbrush()
        Assert.Equal("0.0%", CStr(_sheet.Range("B1:B2").NumberFormat))

        _sheet.Range("C1").Select()
        _global.GetDMPaintbrush()
        _sheet.Range("D1").Select()
        _global.ApplyDMPaintbrush()
        Assert.Equal("0.00x", CStr(_sheet.Range("D1").NumberFormat))
    End Sub

    ''' <summary>
    ''' Settings and look-fors hold the same two colours. Uncoloured cells get the first, then the
    ''' second, then the first again. Both cells of A1:B1 take each colour together.
    ''' </summary>
    <Fact>
    Public Sub AColorToggleCyclesTheCellColorsItLooksFor()
        Dim toggle As New cLongToggle With {.Name = "Inputs"}
        For Each color In {65535, 255}
            toggle.Settings.Add(color)
            toggle.LookFors.Add(color)
        Next
        mDOM.UserSettings.MyColorToggle2 = toggle
        _sheet.Range("A1:B1").Select()

        _global.ApplyLongToggle("MyColorToggle2")
        Assert.Equal(65535, CInt(_sheet.Range("A1:B1").Interior.Color))
        _global.ApplyLongToggle("MyColorToggle2")
        Assert.Equal(255, CInt(_sheet.Range("A1:B1").Interior.Color))
        _global.ApplyLongToggle("MyColorToggle2")
        Assert.Equal(65535, CInt(_sheet.Range("A1:B1").Interior.Color))
    End Sub

    ''' <summary>
    ''' One decimal is added to or taken from the digits: 0.00% becomes 0.000% and 0.0% becomes 0%.
    ''' General becomes 0.0. "0" has no decimals to remove and stays "0". In a format with several
    ''' sections, each number section gets the decimal, while the quoted "-" section is left alone.
    ''' </summary>
    <Fact>
    Public Sub DecimalsAreAddedAndTakenOffInEachSectionOfTheFormat()
        Assert.Equal("0.000%", mMacros.ChangeFormatDecimals("0.00%", 1))
        Assert.Equal("0%", mMacros.ChangeFormatDecimals("0.0%", -1))
        Assert.Equal("0.0", mMacros.ChangeFormatDecimals("General", 1))
        Assert.Equal("0", mMacros.ChangeFormatDecimals("0", -1))
        Assert.Equal("#,##0.0_);(#,##0.0);""-""", mMacros.ChangeFormatDecimals("#,##0_);(#,##0);""-""", 1))
    End Sub

    ''' <summary>
    ''' With the same-format option on, A2 takes A1's "0.0" plus one decimal, so it becomes "0.00".
    ''' With the option off, each cell changes on its own. A1 goes from 0.00 to 0.0, and A2's "0%"
    ''' has no decimal to remove, so it stays "0%".
    ''' </summary>
    <Fact>
    Public Sub IncreaseDecimalUsesTheFirstCellsFormatOrEachCellsOwn()
        _sheet.Range("A1").NumberFormat = "0.0"
        _sheet.Range("A2").NumberFormat = "0%"
        _sheet.Range("A1:A2").Select()

        _global.IncreaseDecimal()
        Assert.Equal("0.00", CStr(_sheet.Range("A2").NumberFormat))

        mDOM.UserSettings.bSameNumFormatOnIncDecDecimal = False
        _sheet.Range("A2").NumberFormat = "0%"
        _global.DecreaseDecimal()
        Assert.Equal("0.0", CStr(_sheet.Range("A1").NumberFormat))
        Assert.Equal("0%", CStr(_sheet.Range("A2").NumberFormat))
    End Sub

    ''' <summary>
    ''' One step up leaves B1 at 12 points, and two steps down leave both cells at 10. Each step is
    ''' one point, and both cells take the same size.
    ''' </summary>
    <Fact>
    Public Sub FontSizeGrowsAndShrinksFromTheFirstCell()
        _sheet.Range("A1:B1").Select()
        _global.IncreaseFontSize()
        Assert.Equal(12.0, CDbl(_sheet.Range("B1").Font.Size))
        _global.DecreaseFontSize()
        _global.DecreaseFontSize()
        Assert.Equal(10.0, CDbl(_sheet.Range("A1:B1").Font.Size))
    End Sub

    ''' <summary>
    ''' The formula is wrapped in IFERROR with ErrorMsg "0" as the fallback. The constant in A2 is
    ''' not touched. A second run on the wrapped formula takes the wrapper off again.
    ''' </summary>
    <Fact>
    Public Sub CheckForErrorsWrapsTheFormulasAndUnwrapsThemAgain()
        _sheet.Range("A1").Formula = "=B1/C1"
        _sheet.Range("A2").Value = 7
        _sheet.Range("A1:A2").Select()

        _global.CheckForErrors()
        Assert.Equal("=IFERROR(B1/C1, 0)", CStr(_sheet.Range("A1").Formula))
        Assert.Equal(7.0, CDbl(_sheet.Range("A2").Value))
        _global.CheckForErrors()
        Assert.Equal("=B1/C1", CStr(_sheet.Range("A1").Formula))
    End Sub

    ''' <summary>
    ''' The wrapper is recognised and removed even though its fallback, NA(), is not the current
    ''' ErrorMsg "0".
    ''' </summary>
    <Fact>
    Public Sub CheckForErrorsUnwrapsAFormulaWrappedWithAnEarlierErrorMessage()
        _sheet.Range("A1").Formula = "=IFERROR(B1/C1, NA())"
        _sheet.Range("A1").Select()

        _global.CheckForErrors()
        Assert.Equal("=B1/C1", CStr(_sheet.Range("A1").Formula))
    End Sub

    ''' <summary>
    ''' Each call switches A1 between the leader-dot text format "@*." and General.
    ''' </summary>
    <Fact>
    Public Sub LeaderDotsAreToggled()
        _sheet.Range("A1").Select()
        _global.LeaderDots()
        Assert.Equal("@*.", CStr(_sheet.Range("A1").NumberFormat))
        _global.LeaderDots()
        Assert.Equal("General", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    ''' <summary>
    ''' B3's 10 moves to B4, so a row is inserted at the selection's row. The new row 3 is 4.5 high
    ''' and underlined only across B3:C3, which is why D3 has no bottom border.
    ''' </summary>
    <Fact>
    Public Sub TheSumBarIsAThinUnderlinedRowAboveTheSelection()
        _sheet.Range("B3").Value = 10
        _sheet.Range("B3:C3").Select()

        _global.SumBar()
        Assert.Equal(10.0, CDbl(_sheet.Range("B4").Value))
        Assert.Equal(4.5, CDbl(_sheet.Range("B3").RowHeight))
        Assert.Equal(CInt(Excel.XlLineStyle.xlContinuous), CInt(_sheet.Range("B3:C3").Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle))
        Assert.Equal(CInt(Excel.XlLineStyle.xlLineStyleNone), CInt(_sheet.Range("D3").Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle))
    End Sub

    ''' <summary>
    ''' The second argument False makes these calls act on rows. Inserting at row 2 pushes "x" down
    ''' to A3, and deleting brings it back to A2. ShowOutlineLevels with False, False collapses the
    ''' new group and hides row 2. False, True shows it again.
    ''' </summary>
    <Fact>
    Public Sub RowsAreInsertedDeletedGroupedCollapsedAndHidden()
        _sheet.Range("A2").Value = "x"
        _sheet.Range("B2").Select()
        _global.RowColumnCommand("Insert", False)
        Assert.Equal("x", CStr(_sheet.Range("A3").Value))
        _global.RowColumnCommand("Delete", False)
        Assert.Equal("x", CStr(_sheet.Range("A2").Value))

        _global.RowColumnCommand("Group", False)
        _global.ShowOutlineLevels(False, False)
        Assert.True(CBool(_sheet.Range("A2").EntireRow.Hidden))
        _global.ShowOutlineLevels(False, True)
        Assert.False(CBool(_sheet.Range("A2").EntireRow.Hidden))

        _sheet.Range("A5").Select()
        _global.RowColumnCommand("Hide", False)
        Assert.True(CBool(_sheet.Range("A5").EntireRow.Hidden))
        _global.RowColumnCommand("Unhide", False)
        Assert.False(CBool(_sheet.Range("A5").EntireRow.Hidden))
    End Sub

    ''' <summary>
    ''' A whole-column selection is grouped and hidden as a column, and ShowOutlineLevels(True,
    ''' True) expands it. A single cell falls back to its row, so C4 hides row 4.
    ''' </summary>
    <Fact>
    Public Sub SmartHideGroupsAndHidesWholeColumnsOrElseRows()
        _sheet.Range("C:C").Select()
        _global.SmartHide()
        Assert.True(CBool(_sheet.Range("C:C").Hidden))
        _global.ShowOutlineLevels(True, True)
        Assert.False(CBool(_sheet.Range("C:C").Hidden))

        _sheet.Range("C4").Select()
        _global.SmartHide()
        Assert.True(CBool(_sheet.Range("A4").EntireRow.Hidden))
    End Sub

    ''' <summary>
    ''' With True the command acts on columns. Column B is fitted to B1's text, giving a width of
    ''' 14, even though only B2 is selected.
    ''' </summary>
    <Fact>
    Public Sub AutoColumnWidthFitsTheLongestText()
        _sheet.Range("B1").Value = "Revenue growth"
        _sheet.Range("B2").Select()
        _global.RowColumnCommand("AutoFit", True)
        Assert.Equal(14.0, CDbl(_sheet.Range("B1").ColumnWidth))
    End Sub

    ''' <summary>
    ''' The light outline uses hairline edges. BorderTop sets the top edge to thin, and BorderNone
    ''' leaves the edges with no line, checked here on the right edge.
    ''' </summary>
    <Fact>
    Public Sub BordersAreDrawnOnTheOutlineAndTakenOff()
        _sheet.Range("B2:C3").Select()
        _global.BorderOutlineLight()
        Assert.Equal(CInt(Excel.XlBorderWeight.xlHairline), CInt(_sheet.Range("B2:C3").Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight))
        _global.BorderTop()
        Assert.Equal(CInt(Excel.XlBorderWeight.xlThin), CInt(_sheet.Range("B2:C3").Borders(Excel.XlBordersIndex.xlEdgeTop).Weight))

        _global.BorderNone()
        Assert.Equal(CInt(Excel.XlLineStyle.xlLineStyleNone), CInt(_sheet.Range("B2:C3").Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle))
    End Sub

    ''' <summary>
    ''' From a maximized window the size is set back to normal with a width of 768.
    ''' </summary>
    <Fact>
    Public Sub TheTrainingWindowSizeIsTheLessonsScreen()
        _excel.WindowState = Excel.XlWindowState.xlMaximized
        _global.TrainingWindowSize()
        Assert.Equal(Excel.XlWindowState.xlNormal, _excel.WindowState)
        Assert.Equal(768.0, _excel.Width)
    End Sub
End Class
