Imports BelroRen
Imports BelroRen.Comments
Imports DMInterfaces
Imports DMLinkLibB
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Excel links of the linked item wizard: a linked item's parts as the pieces it lists.
''' </summary>
Public Class LinkedPiecesTests

    <Fact>
    Public Sub ALinkedItemsPartsAreListedWithTheirSourcesAndContextParts()
        ' The XML holds an item whose Full text is "=120+35" and which has two parts. The first
        ' part (T="0") carries a source with a context and one document location. The second
        ' (T="1") has no source, and the test expects it to come out as a comment or context
        ' piece.
        Dim item As New iLinkedItem
        Assert.True(item.LoadFromXMLStr(
            "<Data vendor=""BelreVo""><Itm Full=""=120+35""><Prts>" &
            "<Prt V=""120"" T=""0""><Src Ctxt=""page 3""><DocDefn><DocLocations><L>C:\Filings\Annual report.pdf</L></DocLocations></DocDefn></Src></Prt>" &
            "<Prt V=""35"" T=""1"" /></Prts></Itm></Data>"))

        ' One piece is expected per Prt element, in the XML's order, so index 0 is the sourced
        ' part and index 1 is the part without a source.
        Dim pieces = LinkItemPieceCollection.CreateFromLinkItem(item)

        Assert.Equal(2, pieces.Count)
        Dim link = Assert.IsType(Of cLinkInfo)(pieces(0))
        Assert.Equal("120", link.PieceValue)
        ' Only the last segment of the DocLocations path is expected, so "C:\Filings\Annual
        ' report.pdf" gives "Annual report.pdf".
        Assert.Equal("Annual report.pdf", link.SourceFileName)
        Assert.Equal("page 3", link.SourceContext)
        ' FullItemText is the item's Full attribute, the whole formula text, not this piece's own
        ' value.
        Assert.Equal("=120+35", link.FullItemText)
        Assert.False(link.IsCommentOrContext)
        Assert.True(pieces(1).IsCommentOrContext)
    End Sub
End Class

''' <summary>
''' The linked item wizard's handlers (048's form on Xvfb): the pieces listed, what the selection allows.
''' </summary>
Public Class LinkedItemWizardTests

    <Fact>
    Public Sub AllPiecesSelectedAllowUnlinkButNoSourceOperationAndUnlinkEmptiesTheList()
        ' A real Excel application and sheet are needed because the item below is bound to a cell
        ' range.
        Dim app As New Excel.Application
        Dim sheet As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)
        Dim item As New iLinkedItem
        Assert.True(item.LoadFromXMLStr(
            "<Data vendor=""BelreVo""><Itm Full=""=120+35""><Prts><Prt V=""120"" T=""0"" /><Prt V=""35"" T=""1"" /></Prts></Itm></Data>"))
        ' Binds the loaded item to cell B4 of this sheet through AppLinkedItem before the wizard
        ' is shown its pieces.
        item.AppLinkedItem = New iLinkedItemXL With {.XLRange = sheet.Range("B4")}
        Dim wizard As New iXlinkedItems
        ' The Finally block makes CloseLiw run even when an assertion throws, so the wizard's form
        ' does not outlive the test.
        Try
            wizard.ShowLinkObjects(LinkItemPieceCollection.CreateFromLinkItem(item))
            wizard.SelectAll()

            ' The selection is mixed: one sourced piece and one comment or context piece. It
            ' allows unlink but no source operation, and it is not comments or context only.
            Assert.False(wizard.SelectionSupportsSourceOperation)
            Assert.True(wizard.AnyCommentsOrContextLinksSelected)
            Assert.False(wizard.OnlyCommentsOrContextLinksSelected)
            Assert.True(wizard.SelectionSupportsUnlinkOperation)

            ' After UnLink a second SelectAll finds nothing to unlink and no comment or context
            ' pieces, so the list is expected to be empty.
            wizard.UnLink()
            wizard.SelectAll()
            Assert.False(wizard.SelectionSupportsUnlinkOperation)
            Assert.False(wizard.AnyCommentsOrContextLinksAvailable)
        Finally
            wizard.CloseLiw()
        End Try
    End Sub
End Class

''' <summary>
''' Which links a cell holds, as the undo and redo of the product ask (diUndoRedo).
''' </summary>
Public Class LinkItemInfoTests

    <Fact>
    Public Sub AHyperlinkIsALinkAndAPlainFormulaIsNone()
        Dim app As New Excel.Application
        Dim sheet As Excel.Worksheet = app.Workbooks.Add().Worksheets(1)
        ' A1 holds only a formula and gets no hyperlink, giving the no-links case.
        sheet.Range("A1").Formula = "=1+2"
        sheet.Range("B1").Formula = "Filing"
        ' The hyperlink is added over a cell that already holds text, so B1's HasLinks comes from
        ' the hyperlink alone.
        sheet.Hyperlinks.Add(sheet.Range("B1"), "https://example.com/filing.pdf")

        Dim undo As New diUndoRedo
        Assert.False(undo.GetRangeLinkItemInfo(sheet.Range("A1")).HasLinks)
        Assert.True(undo.GetRangeLinkItemInfo(sheet.Range("B1")).HasLinks)
        ' A hyperlink counts as a link but carries no context comments.
        Assert.False(undo.GetRangeLinkItemInfo(sheet.Range("B1")).HasContextComments)
    End Sub
End Class

''' <summary>
''' Comments exported to a cell's note: each comment under its writer's name.
''' </summary>
Public Class CellCommentsTests

    ''' <summary>
    ''' Remark only implements the two ICreatorAwareContent properties, a value and its creator, so
    ''' the comments can be built inline.
    ''' </summary>
    Private Class Remark
        Implements ICreatorAwareContent
        Public Property PieceValue As String Implements ICreatorAwareContent.PieceValue
        Public Property Creator As String Implements ICreatorAwareContent.Creator
    End Class

    <Fact>
    Public Sub CommentsOfACellGoIntoItsNoteOneAfterTheOther()
        Dim app As New Excel.Application
        Dim book = app.Workbooks.Add()
        Dim ok As Boolean
        ' NewPublic hands this Excel instance to the product, which keeps it in a module field.
        ' The ok flag must be True before CellComments can reach the workbook.
        Call New iPublic().NewPublic(ok, app, New DMVBLibB.iVBLibPublic, New GaldaTro.iXLLibPublic)
        Assert.True(ok)

        Dim comments As New List(Of ICreatorAwareContent) From {
            New Remark With {.Creator = "ann", .PieceValue = "ties to note 4"},
            New Remark With {.Creator = "bob", .PieceValue = "checked"}}
        ' The target is given as a sheet-qualified address string, not a Range, and the check
        ' below reads the note from C3 of the new workbook's first sheet.
        Call New CellComments("Sheet1!C3", comments).ExportToCell()

        Dim note = CType(book.Worksheets(1), Excel.Worksheet).Range("C3").Comment
        Assert.NotNull(note)
        ' Each comment becomes its writer's name and a colon, a line feed, then its text;
        ' consecutive comments are joined by one more line feed, in list order.
        Assert.Equal("ann:" & vbLf & "ties to note 4" & vbLf & "bob:" & vbLf & "checked", note.Text())
    End Sub
End Class
