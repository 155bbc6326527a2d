Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' TalviDex's sheet, table and row/column commands on the stand-in Excel, through iGlobal as the
''' dispatcher calls them.
''' </summary>
Public Class SheetCommandsTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts with its own
    ''' application, workbook and iGlobal.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _book As Excel.Workbook
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _global As New TalviDex.iGlobal()

    ''' <summary>
    ''' The workbook is added before NewPublic so that an active sheet exists when TalviDex is
    ''' loaded. NewPublic reports success through ok. UserSettings is replaced afterwards because it
    ''' lives in a shared module field that other test classes also set, and values left there must
    ''' not carry into these tests.
    ''' </summary>
    Public Sub New()
        _book = _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim ok As Boolean
        Call New TalviDex.iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        Assert.True(ok)
        TalviDex.mDOM.UserSettings = New TalviDex.cUserSettings()
    End Sub

    ''' <summary>
    ''' The sheets are ordered _sheet, second, then third, and third is hidden. LastWorksheet
    ''' therefore stops on second instead of third, while FirstWorksheet returns to _sheet.
    ''' </summary>
    <Fact>
    Public Sub FirstAndLastWorksheetSkipHiddenSheets()
        Dim second As Excel.Worksheet = CType(_book.Worksheets.Add(After:=_sheet), Excel.Worksheet)
        Dim third As Excel.Worksheet = CType(_book.Worksheets.Add(After:=second), Excel.Worksheet)
        third.Visible = Excel.XlSheetVisibility.xlSheetHidden

        _global.LastWorksheet()
        Assert.Same(second, _excel.ActiveSheet)
        _global.FirstWorksheet()
        Assert.Same(_sheet, _excel.ActiveSheet)
    End Sub

    ''' <summary>
    ''' A trailing comma after the digits scales the shown value by a thousand, and each section
    ''' gets its own comma. The first ShiftDecimalRight removes those commas again. The second finds
    ''' no comma to remove, and the assertion expects the format to stay unchanged rather than fail.
    ''' </summary>
    <Fact>
    Public Sub ShiftDecimalScalesEachSectionByAThousandAndBack()
        _sheet.Range("A1").NumberFormat = "#,##0.0;(#,##0.0)"
        _sheet.Range("A1").Select()

        _global.ShiftDecimalLeft()
        Assert.Equal("#,##0.0,;(#,##0.0,)", CStr(_sheet.Range("A1").NumberFormat))
        _global.ShiftDecimalRight()
        _global.ShiftDecimalRight()
        Assert.Equal("#,##0.0;(#,##0.0)", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    ''' <summary>
    ''' "General" has no digits to scale, so it becomes "0,". The comma goes after the 0 and before
    ''' the quoted " 0#", so the 0 and # inside the quotes are not counted as digits. The "@" text
    ''' section is left as it is, and shifting right on a format without a comma returns it
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub ShiftDecimalLeavesQuotedTextBracketsAndTextSectionsAlone()
        Assert.Equal("0,", TalviDex.mSheetCommands.ShiftDecimalFormat("General", True))
        Assert.Equal("[Red]0,"" 0#"";@", TalviDex.mSheetCommands.ShiftDecimalFormat("[Red]0"" 0#"";@", True))
        Assert.Equal("0.00", TalviDex.mSheetCommands.ShiftDecimalFormat("0.00", False))
    End Sub

    ''' <summary>
    ''' Both calls act on the whole A1:B1 selection. The first call turns wrapping on, checked here
    ''' on B1, and the second turns it off, checked on A1.
    ''' </summary>
    <Fact>
    Public Sub WrapTextTogglesTheSelection()
        _sheet.Range("A1:B1").Select()
        _global.WrapText()
        Assert.True(CBool(_sheet.Range("B1").WrapText))
        _global.WrapText()
        Assert.False(CBool(_sheet.Range("A1").WrapText))
    End Sub

    ''' <summary>
    ''' The toggle's settings and look-fors are both 1, 2 and 0, in that order. Four presses give 1,
    ''' 2, 0 and then 1 again, which shows the cycle wraps after the last entry. The first press
    ''' also right-aligns the cell.
    ''' </summary>
    <Fact>
    Public Sub RightIndentToggleRightAlignsWithTheNextIndentAndWrapsAround()
        Dim toggle As New TalviDex.cLongToggle()
        For Each indent In {1, 2, 0}
            toggle.Settings.Add(indent)
            toggle.LookFors.Add(indent)
        Next
        TalviDex.mDOM.UserSettings.RightIndentToggle = toggle
        _sheet.Range("A1").Select()

        _global.ApplyRightIndentToggle()
        Assert.Equal(CInt(Excel.XlHAlign.xlHAlignRight), CInt(_sheet.Range("A1").HorizontalAlignment))
        Assert.Equal(1, CInt(_sheet.Range("A1").IndentLevel))
        _global.ApplyRightIndentToggle()
        _global.ApplyRightIndentToggle()
        Assert.Equal(0, CInt(_sheet.Range("A1").IndentLevel))
        _global.ApplyRightIndentToggle()
        Assert.Equal(1, CInt(_sheet.Range("A1").IndentLevel))
    End Sub

    ''' <summary>
    ''' Each press moves the text one step through lower, proper and upper case, then back to lower.
    ''' The formula in A2 is part of the selection but keeps "=A1" every time.
    ''' </summary>
    <Fact>
    Public Sub ToggleCaseCyclesLowerProperUpperAndLeavesFormulas()
        _sheet.Range("A1").Value = "net revenue"
        _sheet.Range("A2").Formula = "=A1"
        _sheet.Range("A1:A2").Select()

        _global.ToggleCase()
        Assert.Equal("Net Revenue", CStr(_sheet.Range("A1").Value))
        _global.ToggleCase()
        Assert.Equal("NET REVENUE", CStr(_sheet.Range("A1").Value))
        _global.ToggleCase()
        Assert.Equal("net revenue", CStr(_sheet.Range("A1").Value))
        Assert.Equal("=A1", CStr(_sheet.Range("A2").Formula))
    End Sub

    ''' <summary>
    ''' B2 touches A1 only diagonally and is still counted in the table around A1, so its font grows
    ''' by one point. D4 is cut off by an empty row and an empty column, so it keeps its size.
    ''' DecreaseTableSize takes the one point back off.
    ''' </summary>
    <Fact>
    Public Sub TableSizeChangesTheFontOfTheTableAroundTheCell()
        _sheet.Range("A1").Value = 1
        _sheet.Range("B2").Value = 2
        _sheet.Range("D4").Value = 3
        _sheet.Range("A1").Select()
        Dim before As Double = CDbl(_sheet.Range("B2").Font.Size)

        _global.IncreaseTableSize()
        Assert.Equal(before + 1, CDbl(_sheet.Range("B2").Font.Size))
        Assert.Equal(before, CDbl(_sheet.Range("D4").Font.Size))
        _global.DecreaseTableSize()
        Assert.Equal(before, CDbl(_sheet.Range("A1").Font.Size))
    End Sub

    ''' <summary>
    ''' A1 holds the first row height (30) and the first column width (20) of A1:C3. After the two
    ''' calls, row 3 and column C carry the same values.
    ''' </summary>
    <Fact>
    Public Sub AdjustRowsAndColumnsMatchTheFirstOfTheSelection()
        _sheet.Range("A1").RowHeight = 30
        _sheet.Range("A1").ColumnWidth = 20
        _sheet.Range("A1:C3").Select()

        _global.AdjustRows()
        _global.AdjustColumns()
        Assert.Equal(30.0, CDbl(_sheet.Range("A3").RowHeight))
        Assert.Equal(20.0, CDbl(_sheet.Range("C1").ColumnWidth))
    End Sub

    ''' <summary>
    ''' Only the name whose reference contains #REF! is deleted, and "Good" is the single name left
    ''' in the workbook.
    ''' </summary>
    <Fact>
    Public Sub CleanUpNamesDeletesOnlyBrokenNames()
        _book.Names.Add("Good", "=Sheet1!$A$1")
        _book.Names.Add("Broken", "=#REF!$A$1")

        _global.CleanUpNames()
        Assert.Equal({"Good"}, _book.Names.Cast(Of Excel.Name)().Select(Function(n) CStr(n.Name)).ToArray())
    End Sub

    ''' <summary>
    ''' The copy takes rows 1 and 2 and columns A and B. Only row info is chosen for the paste. Row
    ''' 10 gets row 1's height of 30, and row 11 gets row 2's grouping at outline level 2. No hidden
    ''' option is set, so row 11 stays visible. Column widths are not pasted, so D10 does not take
    ''' B's width of 20.
    ''' </summary>
    <Fact>
    Public Sub PasteRowColInfoCopiesHeightsHiddenAndGroupsOfTheChosenKind()
        _sheet.Range("A1").RowHeight = 30
        _sheet.Range("A2").EntireRow.Group()
        _sheet.Range("B1").ColumnWidth = 20
        _sheet.Range("A2").EntireRow.Hidden = True
        _sheet.Range("A1:B2").Select()
        _global.CopyRowColInfo()

        With TalviDex.mDOM.UserSettings
            .bPasteRowInfo = True
            .bPasteRowColSize = True
            .bPasteRowColGroupedState = True
        End With
        _sheet.Range("C10").Select()
        _global.PasteRowColInfo()

        Assert.Equal(30.0, CDbl(_sheet.Range("A10").RowHeight))
        Assert.Equal(2, CInt(_sheet.Range("A11").EntireRow.OutlineLevel))
        Assert.False(CBool(_sheet.Range("A11").EntireRow.Hidden))
        Assert.NotEqual(20.0, CDbl(_sheet.Range("D10").ColumnWidth))
    End Sub

    ''' <summary>
    ''' Pasted at D5, the formulas keep their references as written. The relative A1 is not moved
    ''' four rows down and three columns across, as an ordinary paste would move it.
    ''' </summary>
    <Fact>
    Public Sub ExactFormulasArePastedWithTheirReferencesUnchanged()
        _sheet.Range("B1").Formula = "=A1*2"
        _sheet.Range("B2").Formula = "=$A$2+A1"
        _sheet.Range("B1:B2").Select()
        _global.CopyExactFormulas()

        _sheet.Range("D5").Select()
        _global.PasteExactFormulas()
        Assert.Equal("=A1*2", CStr(_sheet.Range("D5").Formula))
        Assert.Equal("=$A$2+A1", CStr(_sheet.Range("D6").Formula))
    End Sub
End Class
