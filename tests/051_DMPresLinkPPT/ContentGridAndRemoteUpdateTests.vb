Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT.ShapeTools
Imports Microsoft.Office.Core
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' ReSlide's content replacement, the grid tool's view model and OiRemote's link refresh, on a
''' slide of the stand-in PowerPoint with the add-in connected as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class ContentGridAndRemoteUpdateTests
    Inherits ConnectedPowerPoint

    Private ReadOnly _slide As PowerPoint.Slide

    Public Sub New()
        _slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
    End Sub

    <Fact>
    Public Sub ReplacingContentOfAnInputWithoutAnIDFindsItsShapeByName()
        Dim box = _slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 50)
        box.TextFrame.TextRange.Text = "Old text"

        DMPresLinkPPT.PitchFlair.Presentation.Utils.ReplaceContent(_slide, New List(Of DMPresLinkPPT.PitchFlair.Inputs.InputInfo) From {New DMPresLinkPPT.PitchFlair.Inputs.InputInfo(box.Name, "New text")})

        Assert.Equal("New text", box.TextFrame.TextRange.Text)
    End Sub

    <Fact>
    Public Sub AutoFitSpacingOfTheGridIsTheMinimumSpacingInTheDisplayedUnit()
        Dim shapes = {_slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 10, 50, 50), _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 300, 20, 50, 50)}
        Dim viewModel As New AutoFormatShapesToGrid.ViewModel(shapes)

        viewModel.SelectedGridSpacing = AutoFormatShapesToGrid.ViewModel.GridSpacing.AutoFit

        Assert.Equal(viewModel.MinRowColumnSpacing, viewModel.CustomRowSpacing, 4)
        Assert.Equal(viewModel.MinRowColumnSpacing, viewModel.CustomColumnSpacing, 4)
    End Sub

    <Fact>
    Public Sub APlaceholderGridWhosePlaceholderIsClearedReportsItMissing()
        Dim shapes = {_slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 10, 50, 50), _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 300, 20, 50, 50)}
        Dim viewModel As New AutoFormatShapesToGrid.ViewModel(shapes)
        viewModel.SelectedGridSizing = AutoFormatShapesToGrid.ViewModel.GridSizing.Placeholder
        viewModel.PlaceholderShape = _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 100, 100, 300, 200)

        viewModel.PlaceholderShape = Nothing

        Assert.True(viewModel.IsPlaceholderShapeMissing())
    End Sub

    ''' <summary>
    ''' The user's selected linked table is not among the shapes OiRemote names, so it stays as it was.
    ''' </summary>
    <Fact>
    Public Sub RefreshingLinksOfShapesNotOnTheSlideLeavesTheSelectedLinkedShapeAlone()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                Dim sheet As Excel.Worksheet = excel.Workbooks.Add().Worksheets(1)
                sheet.Range("A1").Value = "North" : sheet.Range("B1").Value = 120
                sheet.Range("A1:B1").Select()
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                Dim table = slide.Shapes(1)
                sheet.Range("B1").Value = 999
                table.Select()

                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef("9999", "Missing", CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Assert.True(result.Error)
                Assert.Equal("120", table.Table.Cell(1, 2).Shape.TextFrame.TextRange.Text)
            End Sub)
    End Sub

End Class
