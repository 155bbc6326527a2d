Imports BelroRen
Imports DMInterfaces
Imports DMLinkLibB
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

' The product keeps Excel in a module field (mDOM), which every test class sets: the classes run one
' after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The link commands as the dispatcher (RensaLor's XLinkDispatcher) runs them through iGlobal, on
''' the stand-in workbook: sources sent from the source document manager, the links they leave in
''' the workbook, and the cut, copy, paste and fills that carry them.
''' </summary>
Public Class XLinkCommandsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh Excel application and
    ''' workbook set up by the constructor.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _book As Excel.Workbook
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _global As iGlobal

    ''' <summary>
    ''' NewPublic connects the product to this Excel instance and must report success. Only then is
    ''' NewGlobal called for the iGlobal whose commands every test drives.
    ''' </summary>
    Public Sub New()
        _book = _excel.Workbooks.Add()
        _sheet = CType(_book.Worksheets(1), Excel.Worksheet)
        Dim ok As Boolean
        Dim product As New iPublic
        product.NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic, New GaldaTro.iXLLibPublic)
        Assert.True(ok)
        _global = product.NewGlobal()
    End Sub

    ''' <summary>A source's XML as the source document manager sends it: its value and document.</summary>
    Private Shared Function SourceXML(value As String, document As String) As String
        ' Only the value and a single document location are set. EncryptedXML gives the text that
        ' UpdateFromIE and NewSourceFromXML take.
        Dim source As New iSource
        source.UpdateValue = value
        source.DocDefn.DocLocations.Add(document)
        Return source.EncryptedXML()
    End Function

    ''' <summary>
    ''' The cell is selected first because UpdateFromIE writes at the selection. A newOperator such
    ''' as "+" appends the value to the cell's formula, and replace overwrites the cell.
    ''' </summary>
    Private Function SendSource(cell As String, value As String, Optional newOperator As String = "", Optional replace As Boolean = False) As Boolean
        _sheet.Range(cell).Select()
        Dim message As String = "", contents As String = ""
        ' message and contents are filled by the call but discarded here; the refusal test
        ' declares its own to read contents.
        Return _global.UpdateFromIE(SourceXML(value, "C:\Filings\Annual report.pdf"), False, newOperator, True, message, replace, contents)
    End Function

    Private Function LinkedPieces() As List(Of ILinkedItemPiece)
        ' Lists every linked piece in the whole workbook; tests compare its count, values and
        ' addresses after each command.
        Return _global.ExportLinkInfoFromWkb(_book).ToList()
    End Function

    <Fact>
    Public Sub ASourceSentToACellIsWrittenAndLinkedAndTheWorkbookExportsTheLink()
        Assert.True(SendSource("B2", "120"))

        Assert.Equal(120.0, CDbl(_sheet.Range("B2").Value))
        ' After a successful write the active cell moves one row down, B2 to B3, ready for the
        ' next source.
        Assert.Equal("B3", _excel.ActiveCell.Address(False, False))
        Dim piece = Assert.Single(LinkedPieces())
        Assert.Equal("Sheet1!B2", piece.FullAddress)
        Assert.Equal("120", piece.PieceValue)
        Assert.Equal("Annual report.pdf", piece.SourceFileName)
        Assert.True(New diUndoRedo().GetRangeLinkItemInfo(_sheet.Range("B2")).HasLinks)
    End Sub

    <Fact>
    Public Sub AnOccupiedCellIsRefusedWithItsContentsUnlessTheSourceIsAddedOrReplacesIt()
        _sheet.Range("B2").Formula = "=100"
        _sheet.Range("B2").Select()
        Dim message As String = "", contents As String = ""

        ' B2 already holds "=100" and neither an operator nor replace is given. The call is
        ' refused with False, hands back the existing formula through contents, and creates no
        ' link.
        Assert.False(_global.UpdateFromIE(SourceXML("120", "a.pdf"), False, "", True, message, False, contents))
        Assert.Equal("=100", contents)
        Assert.Empty(LinkedPieces())

        ' With "+" the value is appended: "=100" then "+" then "35" gives "=100+35". Replace then
        ' writes "7" alone, leaving a single linked piece of value 7.
        Assert.True(SendSource("B2", "35", "+"))
        Assert.Equal("=100+35", _sheet.Range("B2").Formula)
        Assert.True(SendSource("B2", "7", "", True))
        Assert.Equal("7", _sheet.Range("B2").Formula)
        Assert.Equal("7", Assert.Single(LinkedPieces()).PieceValue)
    End Sub

    <Fact>
    Public Sub EditingTheViewSourceReplacesThatPartsValueInTheFormula()
        _sheet.Range("B2").Formula = "=100"
        SendSource("B2", "35", "+")
        _sheet.Range("B2").Select()

        ' RunMacro(3) is run with B2 selected. The next source, though sent with D9 selected, is
        ' expected to replace B2's linked 35 with 40 and leave D9 empty.
        _global.RunMacro(3)
        Assert.True(SendSource("D9", "40"))

        Assert.Equal("=100+40", _sheet.Range("B2").Formula)
        Assert.True(String.IsNullOrEmpty(CStr(_sheet.Range("D9").Formula)))
        Assert.Equal("40", Assert.Single(LinkedPieces()).PieceValue)
    End Sub

    <Fact>
    Public Sub AFormulaBuiltFromSourcesIsWrittenWithItsPartsCountedByInstance()
        Dim linkLib As New iLinkLibPublic
        Dim source = linkLib.NewSourceFromXML(SourceXML("120", "a.pdf"))
        Dim parts As New DMUtilities.CompatibleCollection
        ' The formula contains "120" twice; the count passed to NewLinkedPart results in the
        ' part's Instance being 2.
        parts.Add(linkLib.NewLinkedPart(source, "120", _global.FmlaPieceCount("=120+35+120", "120")))
        _sheet.Range("C3").Select()

        ' UpdateFromXLinkApp writes the whole formula into the selected C3 and links the given
        ' parts collection to it.
        Assert.True(_global.UpdateFromXLinkApp("=120+35+120", parts))

        Assert.Equal("=120+35+120", _sheet.Range("C3").Formula)
        Dim piece = Assert.IsType(Of cLinkInfo)(Assert.Single(LinkedPieces()))
        Assert.Equal(2, piece.LinkedPart.Instance)
    End Sub

    <Fact>
    Public Sub ATableIsWrittenFromTheActiveCellButNotOverOccupiedCells()
        ' The array is declared 0 to 2 in each dimension, but only indices 1 and 2 are filled.
        ' Element (1,1) lands on the active cell B3 and (2,2) on C4.
        Dim table(2, 2) As Object
        table(1, 1) = "Revenue" : table(1, 2) = "120"
        table(2, 1) = "Costs" : table(2, 2) = "35"
        _sheet.Range("C4").Formula = "x"
        _sheet.Range("B3").Select()
        Dim message As String = ""

        ' C4 holds "x" inside the 2×2 area starting at B3, so the write is refused and C4 kept.
        ' Passing True as the fourth argument lets it overwrite.
        Assert.False(_global.UpdateAreaFromDMTable(table, True, message))
        Assert.Equal("x", _sheet.Range("C4").Formula)
        Assert.True(_global.UpdateAreaFromDMTable(table, True, message, True))
        Assert.Equal("Revenue", _sheet.Range("B3").Formula)
        Assert.Equal(35.0, CDbl(_sheet.Range("C4").Value))
    End Sub

    <Fact>
    Public Sub CopiedCellsArePastedWithTheirLinksAndCutOnesTakeThemAlong()
        SendSource("B2", "120")
        _sheet.Range("B2").Select()
        _global.DMCopy()
        _sheet.Range("D2").Select()
        _global.DMPaste()
        ' Export order is not part of the contract, so addresses are sorted before comparing; copy
        ' leaves B2 linked and adds D2.
        Assert.Equal({"Sheet1!B2", "Sheet1!D2"}, LinkedPieces().Select(Function(p) p.FullAddress).OrderBy(Function(a) a))

        _sheet.Range("D2").Select()
        ' Cut then paste moves D2's value and link to F5, emptying D2, while B2's link stays.
        _global.DMCut()
        _sheet.Range("F5").Select()
        _global.DMPaste()
        Assert.True(String.IsNullOrEmpty(CStr(_sheet.Range("D2").Formula)))
        Assert.Equal(120.0, CDbl(_sheet.Range("F5").Value))
        Assert.Equal({"Sheet1!B2", "Sheet1!F5"}, LinkedPieces().Select(Function(p) p.FullAddress).OrderBy(Function(a) a))
    End Sub

    <Fact>
    Public Sub InsertingCopiedCellsMovesTheCellsBelowDownAndPastesWithTheLinks()
        SendSource("B2", "120")
        _sheet.Range("B5").Formula = "below"
        _sheet.Range("B2").Select()
        _global.DMCopy()
        _sheet.Range("B5").Select()

        ' With B5 selected the copied B2 is inserted there: "below" moves to B6 and B5 gets 120
        ' with its own link.
        _global.DMInsertCopiedCells()

        Assert.Equal(120.0, CDbl(_sheet.Range("B5").Value))
        Assert.Equal("below", _sheet.Range("B6").Formula)
        Assert.Equal({"Sheet1!B2", "Sheet1!B5"}, LinkedPieces().Select(Function(p) p.FullAddress).OrderBy(Function(a) a))
    End Sub

    <Fact>
    Public Sub FillDownAndRightFromASingleCellTakeTheNeighboursValueAndLink()
        SendSource("B2", "120")
        _sheet.Range("B3").Select()
        ' Filling a single cell takes the neighbour above (B2 into B3) or to the left (B2 into
        ' C2), link included, giving three links.
        _global.DMFillDown()
        _sheet.Range("C2").Select()
        _global.DMFillRight()

        Assert.Equal(120.0, CDbl(_sheet.Range("B3").Value))
        Assert.Equal(120.0, CDbl(_sheet.Range("C2").Value))
        Assert.Equal({"Sheet1!B2", "Sheet1!B3", "Sheet1!C2"}, LinkedPieces().Select(Function(p) p.FullAddress).OrderBy(Function(a) a))
    End Sub

    <Fact>
    Public Sub UnlinkingKeepsTheValuesAndCleanUpDropsLinksOfEmptiedCells()
        SendSource("B2", "120")
        SendSource("B3", "35")
        SendSource("B4", "7")
        _sheet.Range("B2").Select()
        ' Unlinking B2 drops its link but keeps 120. B3 is cleared by plain ClearContents, and
        ' CleanUpLinkingMetaData is expected to drop its link, leaving B4 alone.
        _global.UnlinkSelectedCells()
        _sheet.Range("B3").ClearContents()

        _global.CleanUpLinkingMetaData()

        Assert.Equal(120.0, CDbl(_sheet.Range("B2").Value))
        Assert.Equal("Sheet1!B4", Assert.Single(LinkedPieces()).FullAddress)
    End Sub
End Class
