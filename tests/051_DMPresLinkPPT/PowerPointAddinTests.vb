Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' DMPresLinkPPT, the PowerPoint add-in, connected to the stand-in PowerPoint as Office (OfficeHost)
''' connects it: the director creates its COI component (DMPresLinkPPT_NET.iPublic, registered in
''' HookKeys.reg) and routes the RalroMexPowerPoint actions to iGlobal.
''' </summary>
<Collection("PowerPoint")>
Public Class PowerPointAddinTests
    Inherits ConnectedPowerPoint

    ''' <summary>
    ''' Sends an action ID through the director for this PowerPoint application and returns whatever
    ''' the routed action returns.
    ''' </summary>
    Private Function Submit(actionID As String) As Object
        Return Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_ppt, actionID)
    End Function

    <Fact>
    Public Sub TheDirectorHandsOutThePowerPointAddinAsItsDMHandler()
        Assert.IsType(Of iGlobal)(Submit("RalroMexPowerPoint.GetDMCoiHandler"))
    End Sub

    <Fact>
    Public Sub TheTaskPanesPitchlyExportGetsItsViewModelFromThePowerPointAddin()
        ' The task pane library is bound to the PowerPoint application before its view model is
        ' asked for.
        BelreVo.TaskPane.Lib.Globals.InitializeOfficeApplication(_ppt)

        Assert.NotNull(New BelreVo.TaskPane.RalroMex.DMCOMOffice().CreatePitchlyControlViewModel())
    End Sub

    <Fact>
    Public Sub SwappingTwoSelectedShapesExchangesTheirPositionsAndSizes()
        Dim slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim first = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 20, 100, 50)
        Dim second = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 300, 200, 40, 30)
        slide.Shapes.Range(New Object() {first.Name, second.Name}).Select()

        ' The two selected shapes trade left, top, width and height, all four at once.
        Submit("RalroMexPowerPoint.GetShapesAndSwapPositionAndSize")

        Assert.Equal({300.0F, 200.0F, 40.0F, 30.0F}, {first.Left, first.Top, first.Width, first.Height})
        Assert.Equal({10.0F, 20.0F, 100.0F, 50.0F}, {second.Left, second.Top, second.Width, second.Height})
    End Sub

    <Fact>
    Public Sub TheTableOfContentsListsTheTitlesOfTheSlidesAfterIt()
        Dim toc = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutText)
        ' The NewTOC tag marks this slide as the table of contents, and the text box is the body
        ' the titles are written into.
        toc.Tags.Add("NewTOC", "1")
        toc.Shapes.AddTitle().TextFrame.TextRange.Text = "Contents"
        Dim body = toc.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 48, 130, 864, 360)
        body.TextFrame.TextRange.Text = "Section"
        body.TextFrame.TextRange.Font.Size = 14
        Dim overview = _presentation.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutTitleOnly)
        overview.Shapes.AddTitle().TextFrame.TextRange.Text = "Overview"
        ' This slide has no title, so it is left out of the contents, and only slides 2 and 4 are
        ' listed.
        _presentation.Slides.Add(3, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim financials = _presentation.Slides.Add(4, PowerPoint.PpSlideLayout.ppLayoutTitleOnly)
        financials.Shapes.AddTitle().TextFrame.TextRange.Text = "Financials"

        Submit("RalroMexPowerPoint.GenerateTableOfContents")

        ' Each listed slide becomes one paragraph made of its title, a tab and its slide number.
        ' The body's font size of 14 carries over to the written paragraphs.
        Assert.Equal("Overview" & vbTab & "2" & vbCr & "Financials" & vbTab & "4", body.TextFrame.TextRange.Text)
        Assert.Equal(14.0F, body.TextFrame.TextRange.Paragraphs(2, 1).Font.Size)
    End Sub
    <Fact>
    Public Sub ALinkedShapeListsItsSourceWorkbook()
        Dim slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim linked = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 20, 100, 50)
        ' The DMSoftTag tag holding this source's XML is what marks the rectangle as linked.
        Dim source As New DMVBLibB.iSrcLM With {.FileName = "Sales.xlsx", .Path = "C:\Models", .DMSheetSlide = "Summary", .AddrActual = "A1:C4", .LastUpdate = "20261214120000"}
        linked.Tags.Add("DMSoftTag", source.GetXML())
        Dim handler As iGlobal = Submit("RalroMexPowerPoint.GetDMCoiHandler")

        ' GetLinkedItems yields one item for the tagged shape, with the tag's file name as its
        ' source file and the same shape object.
        Dim items = DirectCast(handler.GetLinkedItems(linked), IList(Of BelreVo.Utilities.Office.PowerPoint.Interfaces.IPowerPointLinkedItem))

        Dim item = Assert.Single(items)
        Assert.Equal("Sales.xlsx", item.SourceFile)
        Assert.Same(linked, item.GetShape())
    End Sub
    <Fact>
    Public Sub TheLinkedItemsWizardListsTheLinkedShapesAndRemovesTheSelectedLink()
        Dim slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        ' This rectangle has no tag, so the wizard does not list it.
        slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 10, 10)
        Dim linked = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 20, 100, 50)
        Dim source As New DMVBLibB.iSrcLM With {.FileName = "Sales.xlsx", .Path = "C:\Models", .DMSheetSlide = "Summary", .AddrActual = "A1:C4", .LastUpdate = "20261214120000"}
        linked.Tags.Add("DMSoftTag", source.GetXML())

        Using wizard As New fLinkedItems()
            wizard.Show()
            ' A row shows the shape's name and, in its third column, the source address. Unlink
            ' stays disabled until rows are selected.
            Assert.Equal(New String() {linked.Name, "A1:C4"}, {wizard.QAlstMain.Items(0).Text, wizard.QAlstMain.Items(0).SubItems(2).Text})
            Assert.Single(wizard.QAlstMain.Items.Cast(Of Object))
            Assert.False(wizard.QAbtnUnlink.Enabled)

            wizard.QAbtnSelectAll.PerformClick()
            wizard.QAbtnUnlink.PerformClick()

            ' Unlinking empties the tag rather than deleting it, and it drops the row from the
            ' list.
            Assert.Equal("", linked.Tags("DMSoftTag"))
            Assert.Empty(wizard.QAlstMain.Items.Cast(Of Object))
        End Using
    End Sub
    ''' <summary>
    ''' The stack tool's window is WPF (followed through the code): its view model, as the launcher makes it.
    ''' </summary>
    <Fact>
    Public Sub StackingDownPilesTheShapesOnTheLowestOneAtTheSpacingAndCentresThem()
        Dim slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim top = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 100, 50, 200, 40)
        Dim lower = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 400, 300, 100, 60)
        ' The view model is built as the launcher builds it: a stacker with its sorter, an
        ' aligner, the two shapes, the direction Down and the US region. Under that region a
        ' spacing of 1 comes out as 72 points, as the asserts show.
        Dim viewModel As New ShapeTools.StackShapes.StackShapesViewModel(New ShapeTools.StackShapes.ShapesStacker(New ShapeTools.StackShapes.ShapesSorter()), New ShapeTools.AlignShapes.ShapesAligner(), {top, lower}, ShapeTools.StackShapes.StackDirection.Down, New Globalization.RegionInfo("US"))
        viewModel.Spacing = 1

        viewModel.Apply()

        ' The lowest shape stays put. The other goes above it, with its bottom edge 72 points
        ' above the lowest shape's top (300 - 72 - 40 = 188). It is also moved so that the two
        ' horizontal centres match at 450.
        Assert.Equal(300.0F, lower.Top)
        Assert.Equal(300.0F - 72.0F - 40.0F, top.Top)
        Assert.Equal(lower.Left + lower.Width / 2, top.Left + top.Width / 2)
    End Sub
End Class
