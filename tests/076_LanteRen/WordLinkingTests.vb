Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The Word linking engine: Word tables linked to a range of the stand-in workbook in the Excel
''' that Word reaches, through iGlobal's base members (iGlobal itself runs them through WPF's
''' dispatcher frame, which Mono lacks).
''' </summary>
<Collection("Word")>
Public Class WordLinkingTests
    Inherits ConnectedWord

    ''' <summary>
    ''' The workbook this test's source ranges come from. xUnit builds a new instance for each Fact,
    ''' so each test gets a fresh workbook, and Dispose closes it along with any other open
    ''' workbook.
    ''' </summary>
    Private ReadOnly _workbook As Excel.Workbook

    Public Sub New()
        Dim xl As Excel.Application = mXLA.GetXL(True)
        _workbook = xl.Workbooks.Add()
        ' The source is A1:B3: a header row and two data rows. A table built from it therefore has
        ' 3 rows and 2 columns, with "80" at row 3, column 2.
        Dim sheet As Excel.Worksheet = _workbook.Worksheets(1)
        sheet.Range("A1").Value = "Region"
        sheet.Range("B1").Value = "Sales"
        sheet.Range("A2").Value = "North"
        sheet.Range("B2").Value = 120
        sheet.Range("A3").Value = "South"
        sheet.Range("B3").Value = 80
        ' Selecting A1:B3 makes it the range the build methods take from Excel. That is why the
        ' link records below give the address $A$1:$B$3.
        sheet.Range("A1:B3").Select()
    End Sub

    Public Overrides Sub Dispose()
        Dim xl As Excel.Application = mXLA.GetXL(False)
        ' Workbook 1 is closed without saving until none is left, because the collection
        ' re-indexes after each Close. This also closes workbooks a test opens itself, such as the
        ' one ViewSource opens again.
        Do While xl.Workbooks.Count > 0
            xl.Workbooks(1).Close(False)
        Loop
        ' The base class is disposed only after every workbook is closed.
        MyBase.Dispose()
    End Sub

    Private Function CellText(table As Word.Table, row As Integer, column As Integer) As String
        ' A Word cell's range text ends in a paragraph mark (13) and an end-of-cell mark (7).
        ' TrimEnd strips any trailing run of them, so a cell holding 80 compares as "80".
        Return table.Cell(row, column).Range.Text.TrimEnd(ChrW(13), ChrW(7))
    End Function

    <Fact>
    Public Sub TheSelectedExcelRangeBecomesALinkedWordTable()
        ' The selection is collapsed to position 20, which is where each build in these tests puts
        ' its table or text.
        _word.Selection.SetRange(20, 20)

        ' The build returns 1, the number of items it created. The "Sales" argument becomes the
        ' link's Friendly name, which is asserted below.
        Assert.Equal(1, _global.BuildWordTableCalledFromXL("Sales"))

        Dim table As Word.Table = _document.Tables(1)
        Assert.Equal(3, table.Rows.Count)
        Assert.Equal("North", CellText(table, 2, 1))
        Assert.Equal("80", CellText(table, 3, 2))
        ' The collection of linked items is 1-based, so Item(1) is the only link.
        Dim items = _global.LinkedItemsInDoc()
        Assert.Equal(1, items.Count)
        Dim item As cLinkObject = items.Item(1)
        Assert.Equal("Sales", item.SrcLM.Friendly)
        Assert.Equal("Sheet1", item.SrcLM.DMSheetSlide)
        Assert.Equal("$A$1:$B$3", item.SrcLM.AddrActual)
    End Sub

    ''' <summary>The record a document embedded in a slide gives of its linked table.</summary>
    <Fact>
    Public Sub TheLinkedTablesRecordIsTheDocumentsEmbeddedTableSource()
        ' Before any table is built, the document gives an empty string instead of a record.
        Assert.Equal("", _global.EmbWordTableSrcXML(_document))
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")

        ' After the build, the record is XML whose LMFriendly and Address elements hold the link's
        ' name and source range.
        Dim record As XElement = XElement.Parse(_global.EmbWordTableSrcXML(_document))

        Assert.Equal(("Sales", "$A$1:$B$3"), (record.Element("LMFriendly").Value, record.Element("Address").Value))
    End Sub

    <Fact>
    Public Sub AnUpdateBringsTheSourcesValuesAndAnUnlinkedTableStaysAsItIs()
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")
        ' The source changes after the link is made, so the update has a new value to bring in.
        _workbook.Worksheets(1).Range("B2").Value = 150

        ' UpdateAllSilent returns the number of items it updated: here 1, and B2's cell becomes
        ' "150".
        Assert.Equal(1, _global.UpdateAllSilent())
        Assert.Equal("150", CellText(_document.Tables(1), 2, 2))

        ' Unlink detaches the table from its source. The next update finds no item (0) and the
        ' cell keeps 150 instead of taking 99.
        _global.Unlink()
        _workbook.Worksheets(1).Range("B2").Value = 99
        Assert.Equal(0, _global.UpdateAllSilent())
        Assert.Equal("150", CellText(_document.Tables(1), 2, 2))
    End Sub

    ''' <summary>
    ''' A Word table laid out beforehand, with its own heading and total rows and a sub-heading
    ''' where the source's row is blank: its skip rule keeps them.
    ''' </summary>
    <Fact>
    Public Sub TheTablesSkipRuleKeepsItsHeadingTotalAndTheRowsWhereTheSourceIsBlank()
        ' Blanking A2 and B2 leaves source row 2 empty, so only the header row and South carry
        ' text.
        _workbook.Worksheets(1).Range("A2").Value = Nothing
        _workbook.Worksheets(1).Range("B2").Value = Nothing
        ' A 5 by 2 table is laid out in Word before the build, with its own heading, sub-heading
        ' and total text.
        Dim table As Word.Table = _document.Tables.Add(_document.Range(20, 20), 5, 2)
        table.Cell(1, 1).Range.Text = "By region"
        table.Cell(3, 1).Range.Text = "Sub-heading"
        table.Cell(5, 1).Range.Text = "Total"
        ' The arguments are kept top rows 1, kept bottom rows 1, blank rows kept (True) and blank
        ' columns not (False). FetchTableProps returns the same four values below.
        _global.ChangeTableProps(table, 1, 1, True, False)
        _word.Selection.SetRange(20, 20)

        ' The build fills the table already at the selection instead of inserting a new one.
        _global.BuildWordTable(False)

        ' Traced: row 1 keeps its heading and row 2 takes source row 1 ("Region"). Row 3 keeps
        ' "Sub-heading" where source row 2 is blank, row 4 takes "South", and row 5 keeps "Total".
        Assert.Equal({"By region", "Region", "Sub-heading", "South", "Total"}, Enumerable.Range(1, 5).Select(Function(row) CellText(table, row, 1)).ToArray())
        Dim top, bottom As Integer
        Dim blankRows, blankColumns As Boolean
        ' The four values come back through ByRef arguments.
        _global.FetchTableProps(table, top, bottom, blankRows, blankColumns)
        Assert.Equal((1, 1, True, False), (top, bottom, blankRows, blankColumns))
    End Sub

    <Fact>
    Public Sub LinkedTextsTakeTheSourcesNewTextAndTheTextsAfterThemMoveWithIt()
        _word.Selection.SetRange(20, 20)
        ' The source is built as tab-separated text instead of a Word table.
        _global.BuildTabbedTableCalledFromXL("Sales")
        ' Selecting B3 makes it the cell that ImportCellFromXLAsText takes.
        _workbook.Worksheets(1).Range("B3").Select()
        ' The document starts with the 20 characters "Net sales by region:", and the tabbed text
        ' takes 31 more up to "80". Position 51 therefore falls just before the tabbed text's last
        ' paragraph mark, where the imported "95" is placed.
        _word.Selection.SetRange(51, 51)
        _global.ImportCellFromXLAsText()
        _workbook.Worksheets(1).Range("A2").Value = "Northeast"
        _workbook.Worksheets(1).Range("B3").Value = 95

        ' Two items are updated: the tabbed text and the imported cell.
        Assert.Equal(2, _global.UpdateAllSilent())

        ' "Northeast" is 4 characters longer than "North", so the imported text moves from 51 to
        ' 55 and still sits right after the new "95".
        Assert.Equal("Net sales by region:Region" & vbTab & "Sales" & vbCr & "Northeast" & vbTab & "120" & vbCr & "South" & vbTab & "95" & "95" & vbCr, _document.Content.Text)
        ' Position 56 lies inside the imported text (55 to 57), so Unlink removes that link and
        ' leaves only the tabbed text.
        _word.Selection.SetRange(56, 56)
        _global.Unlink()
        Assert.Equal(1, _global.LinkedItemsInDoc().Count)
    End Sub

    <Fact>
    Public Sub ViewingTheSourceOpensItsWorkbookAgainAndSelectsTheRange()
        ' The "N" format gives the Guid as 32 digits without hyphens, so each run gets its own
        ' file name.
        Dim file As String = Path.Combine(Path.GetTempPath(), "LanteRenSource" & Guid.NewGuid().ToString("N") & ".xlsx")
        _workbook.SaveAs(file)
        _word.Selection.SetRange(20, 20)
        ' Called without a name, unlike the other builds.
        _global.BuildWordTableCalledFromXL()
        ' Closing the workbook forces ViewSource to open it again from the saved file.
        _workbook.Close(False)
        Try
            _global.ViewSource()

            Dim xl As Excel.Application = mXLA.GetXL(False)
            Assert.Equal(Path.GetFileName(file), xl.ActiveWorkbook.Name)
            Assert.Equal("$A$1:$B$3", xl.Selection.Address.ToString())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub RecordsOfTablesThatAreGoneAreCleanedUp()
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")
        ' A variable is added that looks like a link record but has no table behind it.
        _document.Variables.Add("DMID0123", "<Main />")

        _global.CleanUpDocProps(_document)

        ' Only one variable remains, the record of the real table, and the link is still listed.
        Assert.Equal(1, _document.Variables.Count)
        Assert.Equal(1, _global.LinkedItemsInDoc().Count)
    End Sub

    <Fact>
    Public Sub AColourAppliedToTheSelectionIsTheOneTheNextApplyTakesAgain()
        _global.ApplyFillColor(255)
        _global.ApplyBorderColor(65280)
        ' Shading is reset to automatic, so the parameterless ApplyFillColor below has to bring
        ' back 255, the last colour applied.
        _word.Selection.Shading.BackgroundPatternColor = Word.WdColor.wdColorAutomatic

        _global.ApplyFillColor()
        ' With -1 the font ends as wdColorAutomatic, as asserted below.
        _global.ApplyTextColor(-1)

        Assert.Equal(255, CInt(_word.Selection.Shading.BackgroundPatternColor))
        Assert.Equal(65280, CInt(_word.Selection.Borders.OutsideColor))
        Assert.Equal(Word.WdColor.wdColorAutomatic, _word.Selection.Font.Color)
    End Sub

End Class
