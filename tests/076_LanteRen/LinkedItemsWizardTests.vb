Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMVBLibB
Imports Extensibility
Imports LanteRen
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' What the Linked Items Wizard (fLinkedItems) and the linked table's properties (fTableProp) do
''' under their WPF windows (which Mono lacks): the wizard's list, the update and unlink of the
''' rows selected, the skip rule given to the selected tables.
''' </summary>
<Collection("Word")>
Public Class LinkedItemsWizardTests
    Inherits ConnectedWord

    ''' <summary>
    ''' A workbook in the Excel the add-in reaches through mXLA.GetXL. Its selected A1:B2 is what
    ''' the sends from Excel read.
    ''' </summary>
    Private ReadOnly _workbook As Excel.Workbook

    Public Sub New()
        _workbook = mXLA.GetXL(True).Workbooks.Add()
        Dim sheet As Excel.Worksheet = _workbook.Worksheets(1)
        sheet.Range("A1").Value = "Region"
        sheet.Range("B1").Value = "Sales"
        sheet.Range("A2").Value = "North"
        sheet.Range("B2").Value = 120
        sheet.Range("A1:B2").Select()
    End Sub

    ''' <summary>
    ''' Every workbook in that Excel is closed without saving, always taking index 1 because the
    ''' collection shrinks with each close. Only then does the base class disconnect the add-in and
    ''' sign out.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim xl As Excel.Application = mXLA.GetXL(False)
        Do While xl.Workbooks.Count > 0
            xl.Workbooks(1).Close(False)
        Loop
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub TheWizardListsEachLinkedItemUnderItsIDAndUpdatesAndUnlinksOnlyTheSelectedOnes()
        ' Position 20 is the end of the 20-character text "Net sales by region:", so the table
        ' goes after it. B2 alone is then sent as text at position 0, which gives two linked
        ' items.
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")
        _workbook.Worksheets(1).Range("B2").Select()
        _word.Selection.SetRange(0, 0)
        _global.ImportCellFromXLAsText()
        Dim table As Word.Table = _document.Tables(1)
        ' KeyedLinkObjects keys the items by their ID, so the table item is found under the Word
        ' table's own ID. ListRow shows that item as its ID and the range name Sales.
        Dim items = mLinkedItemsWizard.KeyedLinkObjects(_global.LinkedItemsInDoc())
        Dim tableItem As cLinkObject = items.Item(table.ID)
        Assert.Equal({table.ID, "Sales"}, mLinkedItemsWizard.ListRow(tableItem))
        Assert.Equal(2, items.Count())
        ' The source value changes from 120 to 150 only after both imports, so any cell reading
        ' 150 shows an item that was refreshed.
        _workbook.Worksheets(1).Range("B2").Value = 150
        Dim selected As New iCollection
        selected.Add(tableItem)

        ' Only the table is in the selected collection. UpdateLinks reports one update, and the
        ' table shows 150 while the text at the start still reads 120. UnlinkItems then removes
        ' only the table's link, leaving the text item as the single remaining one.
        Assert.Equal(1, _global.UpdateLinks(selected))
        mLinkedItemsWizard.UnlinkItems(selected)

        Assert.Equal("150", table.Cell(2, 2).Range.Text.TrimEnd(ChrW(13), ChrW(7)))
        Assert.StartsWith("120", _document.Content.Text)
        Dim left As cLinkObject = Assert.Single(_global.LinkedItemsInDoc().Cast(Of cLinkObject))
        Assert.NotNull(left.TextRange)
    End Sub

    <Fact>
    Public Sub TheTablePropertiesGiveTheSelectedTablesTheRowsKeptAndLeaveTheRestOfTheirRule()
        ' This 4x2 table is not built from Excel. ChangeTableProps gives it 0, 0, False, True in
        ' the order FetchTableProps returns them (top, bottom, blank rows, blank columns). The
        ' caret is then put inside it so that SelectedTables finds it.
        Dim table As Word.Table = _document.Tables.Add(_document.Range(20, 20), 4, 2)
        _global.ChangeTableProps(table, 0, 0, False, True)
        _word.Selection.SetRange(20, 20)

        ' SaveTableProps sets top, bottom and blank rows to 1, 2 and True. The blank-columns value
        ' True from ChangeTableProps is kept, so the fetch gives (1, 2, True, True).
        mLinkedItemsWizard.SaveTableProps(mLinkedItemsWizard.SelectedTables(), 1, 2, True)

        Dim top, bottom As Integer
        Dim blankRows, blankColumns As Boolean
        _global.FetchTableProps(table, top, bottom, blankRows, blankColumns)
        Assert.Equal((1, 2, True, True), (top, bottom, blankRows, blankColumns))
    End Sub

    <Fact>
    Public Sub AWorkbookMadeTheItemsSourceIsTheOneTheirUpdateReads()
        ' A unique temporary folder keeps the two saved copies apart from other runs. It is
        ' deleted in Finally even when an assertion fails.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "LanteRen" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            _workbook.SaveAs(Path.Combine(folder, "Sales.xlsx"))
            _word.Selection.SetRange(20, 20)
            ' The link is made while the workbook is saved as Sales.xlsx. The value 300 is written
            ' afterwards and saved only under the second name, so only a read of Sales 2027.xlsx
            ' can give 300.
            _global.BuildWordTableCalledFromXL("Sales")
            _workbook.Worksheets(1).Range("B2").Value = 300
            _workbook.SaveAs(Path.Combine(folder, "Sales 2027.xlsx"))
            Dim items = _global.LinkedItemsInDoc()

            ' SetSourceFile points the listed items at the new file by name and folder. The update
            ' then reads 300, and the item's source keeps the new file name.
            mLinkedItemsWizard.SetSourceFile(items, New iSrcFile With {.FileName = "Sales 2027.xlsx", .PathActive = folder})

            Assert.Equal(1, _global.UpdateLinks(items))
            Assert.Equal("300", _document.Tables(1).Cell(2, 2).Range.Text.TrimEnd(ChrW(13), ChrW(7)))
            Assert.Equal("Sales 2027.xlsx", CType(_global.LinkedItemsInDoc().Item(1), cLinkObject).SrcLM.FileName)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
