Imports FenraLio
Imports mshtml
Imports Xunit

''' <summary>
''' The add-on over a page's text: the numbers of a paragraph (with their units), the tables and
''' their cells in order, and the search terms marked in the page.
''' </summary>
<Collection("The add-on's shared libraries")>
Public Class PageSearchTests
    Implements IDisposable

    ''' <summary>
    ''' The page has two paragraphs with a two-by-two table between them; Paragraph counts only the
    ''' P elements, so index 1 is the paragraph after the table.
    ''' </summary>
    Private Const gcPage As String = "<body><p>Revenue grew to 1,234 million in 2020. Costs fell.</p>" &
        "<table><tr><td>Item</td><td>2020</td></tr><tr><td>Sales</td><td>56</td></tr></table>" &
        "<p>Sales outlook is 7% higher.</p></body>"

    Private ReadOnly _bho As New iDMBHO
    ''' <summary>
    ''' The address given here comes back as the link source's first document location.
    ''' </summary>
    Private ReadOnly _doc As HTMLDocumentClass = HTMLDocumentClass.Parse(gcPage, "http://example.test/report.htm")

    ''' <summary>The page as the browser shows it: the add-on started, the page its active one.</summary>
    Public Sub New()
        _bho.Init(Nothing, 0)
        Dim lPage As New cDMHTMLPage With {.DMBHO = _bho, .HTMLDoc = _doc}
        ' The searches below work on the add-on's active page, so the parsed document must first
        ' be set as that page.
        _bho.ActiveDMHTMLPage = lPage
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _bho.ActiveDMHTMLPage = Nothing
        _bho.Dispose()
    End Sub

    Private Function Paragraph(vIndex As Integer) As IHTMLElement
        Return CType(_doc.body.children, IHTMLElementCollection).Cast(Of IHTMLElement).Where(Function(e) e.tagName = "P").ElementAt(vIndex)
    End Function

    <Fact>
    Public Sub TheParagraphsNumbersAreFoundWithTheirUnitsFirstToLast()
        Dim lFirst = mHTML.FirstNumericValue(Paragraph(0), _bho, False)
        ' The number is found together with its unit word, "million".
        Assert.Equal("1,234 million", lFirst.InnerText)

        ' The next number is taken from the end of the first number's text range, which gives the
        ' year after it.
        Dim lNext = mHTML.NextNumericValue(lFirst.HTMLTxtRange, _bho, False, False, False, False)
        Assert.Equal("2020", lNext.InnerText)

        Dim lLast = mHTML.FirstNumericValue(Paragraph(1), _bho, True)
        Assert.Equal("7%", lLast.InnerText)
    End Sub

    <Fact>
    Public Sub TheTableIsFoundAndItsCellsWalkedByArrows()
        Dim lResult As Integer
        ' lResult comes back 0 with the table found; the page has only one table, so NextTable
        ' returns Nothing.
        Dim lTable = mHTML.FirstTable(False, False, _bho, lResult)
        Assert.Equal(0, lResult)
        Assert.NotNull(lTable)
        Assert.Null(mHTML.NextTable(lTable, True, _bho))

        Dim lDMTR As iDMTextRange = Nothing
        Dim lCell = mHTML.FirstCell(lTable, Nothing, True)
        Assert.NotNull(mHTML.CellDown(lCell, _bho, False, lDMTR))
        ' From the first cell, a step down reaches the second row, whose first cell reads Sales.
        Assert.Equal("Sales", lDMTR.InnerText)
        Assert.NotNull(mHTML.CellRight(lDMTR.CellElement(), _bho, False, lDMTR))
        Assert.Equal("56", lDMTR.InnerText)
        ' The context joins the column's header cell with the row's first cell.
        Assert.Equal("2020 Sales", lDMTR.GetContext())
        ' Past the table's last row there is no cell.
        Assert.Null(mHTML.CellDown(lDMTR.CellElement(), _bho, False, lDMTR))
    End Sub

    ''' <summary>The document viewer's chosen culture.</summary>
    Private Class InvariantCultureResolver
        Implements SDMUtilities.Models.ICultureResolver
        Public Function ResolveCulture() As Globalization.CultureInfo Implements SDMUtilities.Models.ICultureResolver.ResolveCulture
            Return Globalization.CultureInfo.InvariantCulture
        End Function
    End Class

    <Fact>
    Public Sub ASelectedNumberBecomesALinkSourceThatFindsItAgain()
        Dim lNumber = mHTML.FirstNumericValue(Paragraph(0), _bho, False)
        _bho.ActiveDMHTMLPage.SelectDMTR2(lNumber)

        Dim lSource = _bho.LinkSourceToSend(New InvariantCultureResolver)

        Assert.NotNull(lSource)
        Assert.Equal("http://example.test/report.htm", CStr(lSource.DocDefn.DocLocations(1)))
        ' The context is the paragraph's text before the number, without the trailing space.
        Assert.Equal("Revenue grew to", lSource.Context)
        ' The first step finds the number by its place in its paragraph's text.
        Dim lStep As DMLinkLibB.iStep = lSource.LMSteps(1)
        Assert.Equal(CInt(DMLinkLibB.iLinkLibConst.dmStepMethod.dmTxtRangeByCharPos), lStep.StepMethod)
        ' "Revenue grew to " is 16 characters long, so the number begins after 16 characters of
        ' the paragraph text.
        Assert.Equal(16, CInt(lStep.Dimensions("Beg").Value))
    End Sub

    <Fact>
    Public Sub ParagraphModeHighlightsTheFirstParagraphAndGoesOffAgain()
        ' Turning the mode on returns True, highlights the first paragraph's text and sets text
        ' navigation; turning it off returns False and clears both.
        Assert.True(_bho.ToggleParagraphMode())
        Assert.Equal(Paragraph(0).innerText, _bho.ActiveDMHTMLPage.HighlightedDMTR.InnerText)
        Assert.Equal(CInt(dmNavigationMode.dmText), _bho.NavigationMode)

        Assert.False(_bho.ToggleParagraphMode())
        Assert.Null(_bho.ActiveDMHTMLPage.HighlightedDMTR)
        Assert.Equal(CInt(dmNavigationMode.dmNone), _bho.NavigationMode)
    End Sub

    <Fact>
    Public Sub WithoutAnActivePageTheNextTableSearchEndsWithNoneFound()
        _bho.ActiveDMHTMLPage = Nothing
        ' The flag is set first so that the search clearing it can be seen.
        _bho.CanNavigateNext = True

        _bho.NavigateNextTable(True)
        Assert.False(_bho.CanNavigateNext)
    End Sub

    <Fact>
    Public Sub SearchTermsAreCountedAndMarkedInThePage()
        ' "sales" is counted twice, once in the table cell and once in the last paragraph, though
        ' both are written with a capital S.
        Assert.Equal(2, _bho.SearchTerms("sales"))
        Assert.Equal(1, _bho.SearchTerms("Sales outlook", False, True))
        Assert.Equal(0, _bho.SearchTerms("sale", True))
        ' The marking is done through the document's BackColor command.
        Assert.Contains(_doc.Commands, Function(c) c.Key = "BackColor")
    End Sub
End Class
