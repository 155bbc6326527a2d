Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT.ShapeTools
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The shape tools on a slide of the stand-in PowerPoint, with the add-in connected as Office
''' connects it. Their windows are WPF (followed through the code): each test runs what the
''' window's OK runs, with the view model the window is made with.
''' </summary>
<Collection("PowerPoint")>
Public Class ShapeToolsTests
    Inherits ConnectedPowerPoint

    ''' <summary>
    ''' Each fact gets a new instance, so each test places its shapes on a fresh blank slide at
    ''' index 1.
    ''' </summary>
    Private ReadOnly _slide As PowerPoint.Slide

    Public Sub New()
        _slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
    End Sub

    ''' <summary>
    ''' Adds a plain rectangle to the test's slide. Position and size are in points.
    ''' </summary>
    Private Function AddBox(left As Single, top As Single, width As Single, height As Single) As PowerPoint.Shape
        Return _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, left, top, width, height)
    End Function

    <Fact>
    Public Sub AligningByAnEdgeOrCentreMovesTheOtherShapesToTheFirstOnes()
        Dim reference = AddBox(100, 100, 80, 50)
        Dim other = AddBox(300, 250, 20, 10)
        Dim aligner As New AlignShapes.ShapesAligner()

        ' The reference box spans 100 to 180 across and 100 to 150 down. Each call moves the 20x10
        ' box on one axis only: Left puts its left at 100, and Right puts its right at 180 (left
        ' 160). CenterHorizontally puts its centre at 140 (left 130), Bottom puts its bottom at
        ' 150 (top 140), and CenterVertically puts its centre at 125 (top 120).
        aligner.AlignBy(reference, {other}, AlignShapes.ShapesAlignment.Left)
        Assert.Equal(100.0F, other.Left)
        aligner.AlignBy(reference, {other}, AlignShapes.ShapesAlignment.Right)
        Assert.Equal(160.0F, other.Left)
        aligner.AlignBy(reference, {other}, AlignShapes.ShapesAlignment.CenterHorizontally)
        Assert.Equal(130.0F, other.Left)
        aligner.AlignBy(reference, {other}, AlignShapes.ShapesAlignment.Bottom)
        Assert.Equal(140.0F, other.Top)
        aligner.AlignBy(reference, {other}, AlignShapes.ShapesAlignment.CenterVertically)
        Assert.Equal(120.0F, other.Top)
    End Sub

    ''' <summary>
    ''' A column chart linked from Excel as a picture: its landmark holds where the category axis
    ''' lies and each category's centre, as rates of the picture's size.
    ''' </summary>
    <Fact>
    Public Sub AligningToALinkedColumnChartPutsOneShapeUnderEachColumn()
        ' The picture is added from a new, empty temporary file, which is deleted in the Finally.
        Dim picturePath = Path.GetTempFileName()
        Try
            Dim chart = _slide.Shapes.AddPicture(picturePath, MsoTriState.msoFalse, MsoTriState.msoTrue, 100, 50, 400, 200)
            ' The landmark marks a clustered column chart. Its category axis lies at 0.9 of the
            ' picture's height, and its two categories are centred at 0.25 and 0.75 of its width.
            Dim landmark As New DMVBLibB.iSrcLM With {.FileName = "Sales.xlsx", .Path = "C:\Models", .ChartType = CInt(XlChartType.xlColumnClustered), .ChartAlignFixedStartRate = 0.9F}
            landmark.ChartAlignPositionRates = New List(Of Single) From {0.25F, 0.75F}
            chart.Tags.Add("DMSoftTag", landmark.GetXML())
            Dim second = AddBox(400, 400, 40, 20)
            Dim first = AddBox(10, 400, 40, 20)
            Dim extra = AddBox(600, 400, 40, 20)
            Dim chartType = AlignShapesToChart.ShapesToChartAlignmentController.GetChartType(chart)
            ' The shapes are passed out of order, yet the leftmost box gets the first column and
            ' the middle one the second.
            Dim options As New AlignShapesToChart.AlignShapesOptionsViewModel(chart, {second, first, extra}, chartType)
            Dim viewModel As New AlignShapesToChart.AlignToChartViewModel(New AlignShapesToChart.ShapesToChartAlignmentController(), New AlignShapes.ShapesAligner(), options)

            ' The picture is 400x200 at (100, 50), so the axis lies at 50 + 0.9 * 200 = 230, which
            ' becomes each placed shape's top. The first column's centre is at 100 + 0.25 * 400 =
            ' 200, so the 40-wide box goes to left 180, and the second column gives 380. The third
            ' box has no column and stays where it was.
            viewModel.Apply()

            Assert.Equal("Align To Vertical Bar Chart", viewModel.WindowTitle)
            Assert.Equal({180.0F, 230.0F}, {first.Left, first.Top})
            Assert.Equal({380.0F, 230.0F}, {second.Left, second.Top})
            Assert.Equal({600.0F, 400.0F}, {extra.Left, extra.Top})
        Finally
            File.Delete(picturePath)
        End Try
    End Sub

    <Fact>
    Public Sub AligningToATableCentresTheShapesInTheCellsOfTheRowFromTheStartCell()
        ' The table has two rows and three columns over 300x100 at (100, 100), so each cell is 100
        ' wide and 50 high.
        Dim table = _slide.Shapes.AddTable(2, 3, 100, 100, 300, 100).Table
        Dim first = AddBox(10, 400, 40, 20)
        Dim second = AddBox(100, 400, 60, 30)
        Dim viewModel As New AlignShapesToTable.ConfiguratorViewModel(2, {table})
        viewModel.TargetTable = table
        ' The indices count from 1: row 2, column 2 is the cell spanning 200 to 300 across and 150
        ' to 200 down.
        viewModel.RowStartIndex = 2
        viewModel.ColumnStartIndex = 2

        Assert.True(viewModel.CanShapesFitIntoTable())
        ' The box at left 10 is centred in the start cell, whose centre is (250, 175), giving
        ' (230, 165) for a 40x20 box. The other box goes to the next cell along the row, centred
        ' at (350, 175), giving (320, 160) for a 60x30 box.
        Assert.True(AlignShapesToTable.Operation.TryPerformOperation({second, first}, viewModel.Configuration))

        Assert.Equal({230.0F, 165.0F}, {first.Left, first.Top})
        Assert.Equal({320.0F, 160.0F}, {second.Left, second.Top})
    End Sub

    <Fact>
    Public Sub AutoFormattingToAGridPlacesTheShapesInRowsInsideTheGridAndGroupsThem()
        ' Four 50x50 boxes lie roughly as two rows of two. With two rows or columns, they end up
        ' row by row in the order listed.
        Dim shapes = {AddBox(10, 10, 50, 50), AddBox(300, 20, 50, 50), AddBox(20, 300, 50, 50), AddBox(310, 310, 50, 50)}
        Dim viewModel As New AutoFormatShapesToGrid.ViewModel(shapes)
        viewModel.NumberOfRowsOrColumns = 2
        Dim model = viewModel.Model
        Assert.True(viewModel.AreRowAndColumnSpacingValid())
        Assert.True(viewModel.CanShapesFitIntoGrid())

        ' The shapes are placed inside the grid the model describes and grouped. The group becomes
        ' the last shape on the slide, tagged DMAlignedGridShape.
        AutoFormatShapesToGrid.GridShapeAlignment.FormatShapesIntoGrid(_slide, shapes, model)

        Dim grid = _slide.Shapes(_slide.Shapes.Count)
        Assert.Equal(MsoShapeType.msoGroup, grid.Type)
        Assert.NotEqual("", grid.Tags("DMAlignedGridShape"))
        ' Two rows of two, spaced evenly between the grid's edges (as far from the edges as apart).
        Dim gapX = (model.GridWidth - 100) / 3, gapY = (model.GridHeight - 100) / 3
        ' For a grid 400 wide, gapX is (400 - 100) / 3 = 100, so the columns start at GridLeft +
        ' 100 and GridLeft + 250. RoundedComparer absorbs the rounding of the shapes' Single
        ' positions.
        Assert.Equal({model.GridLeft + gapX, model.GridLeft + 2 * gapX + 50, model.GridLeft + gapX, model.GridLeft + 2 * gapX + 50}, shapes.Select(Function(shape) CDbl(shape.Left)), New RoundedComparer())
        Assert.Equal({model.GridTop + gapY, model.GridTop + gapY, model.GridTop + 2 * gapY + 50, model.GridTop + 2 * gapY + 50}, shapes.Select(Function(shape) CDbl(shape.Top)), New RoundedComparer())
    End Sub

    <Fact>
    Public Sub ShiftingAShapeOfAGroupIntoAnotherOnesPlaceMovesTheOnesBetweenOnePlaceBack()
        Dim a = AddBox(10, 10, 40, 40)
        Dim b = AddBox(110, 10, 40, 40)
        Dim c = AddBox(210, 10, 40, 40)
        ' The boxes sit at left 10, 110 and 210 and are grouped under the name Row.
        Dim group = _slide.Shapes.Range(New Object() {a.Name, b.Name, c.Name}).Group()
        group.Name = "Row"

        ' Moving a into c's place sends a to 210, and each shape from b onward moves one place
        ' back: b to a's old 10, and c to b's old 110. Afterwards a group named Row with all three
        ' items is still on the slide.
        ShiftShapes.Operation.SafeShiftShapesByTopLeft(a, c)

        Assert.Equal({210.0F, 10.0F, 110.0F}, {a.Left, b.Left, c.Left})
        Dim regrouped = _slide.Shapes("Row")
        Assert.Equal(MsoShapeType.msoGroup, regrouped.Type)
        Assert.Equal(3, regrouped.GroupItems.Count)
    End Sub

    <Fact>
    Public Sub ATombstoneAddedBeforeOneTakesItsPlaceAndTheLaterOnesMoveOnIntoTheNewOnesPlace()
        Dim first = AddBox(10, 10, 40, 40)
        Dim second = AddBox(110, 10, 40, 40)
        Dim third = AddBox(210, 10, 40, 40)
        Dim added = AddBox(110, 300, 40, 40)
        Dim configuration As New TombstoneShifter.Operation.Configuration With {
            .InsertBeforeOrAfterSelectedTombstone = TombstoneShifter.Operation.Configuration.PlaceRelativeToSelectedTombstone.Before,
            .SelectedTombstone = second}

        ' The list is passed out of order. The added box takes the second's place (110, 10), and
        ' the second moves on into the third's place (210, 10). The third moves into the added
        ' box's old place (110, 300), and the first stays where it was.
        TombstoneShifter.Operation.SafeShiftTombstones(New List(Of PowerPoint.Shape) From {third, first, second}, added, configuration)

        Assert.Equal({10.0F, 10.0F}, {first.Left, first.Top})
        Assert.Equal({110.0F, 10.0F}, {added.Left, added.Top})
        Assert.Equal({210.0F, 10.0F}, {second.Left, second.Top})
        Assert.Equal({110.0F, 300.0F}, {third.Left, third.Top})
    End Sub

    <Fact>
    Public Sub ATombstoneShiftThatCannotPlaceTheNewOneRegroupsTheGridsOwnTombstones()
        Dim first = AddBox(10, 10, 40, 40)
        Dim second = AddBox(110, 10, 40, 40)
        Dim third = AddBox(210, 10, 40, 40)
        Dim grid = _slide.Shapes.Range(New Object() {first.Name, second.Name, third.Name}).Group()
        grid.Name = "Grid"
        Dim added = AddBox(110, 300, 40, 40)
        ' After a tombstone that is not in the grid: the new one has no place.
        Dim configuration As New TombstoneShifter.Operation.Configuration With {
            .InsertBeforeOrAfterSelectedTombstone = TombstoneShifter.Operation.Configuration.PlaceRelativeToSelectedTombstone.After,
            .SelectedTombstone = added}

        ' The selected tombstone is the added box, which lies outside the grid, so the new one has
        ' no place. The grid is regrouped under its own name from the same three shapes, and the
        ' added box does not move.
        TombstoneShifter.Operation.SafeShiftTombstones(New List(Of PowerPoint.Shape) From {grid}, added, configuration)

        Dim regrouped = _slide.Shapes("Grid")
        Assert.Equal({first.Id, second.Id, third.Id}, regrouped.GroupItems.Cast(Of PowerPoint.Shape).Select(Function(shape) shape.Id).OrderBy(Function(id) id))
        Assert.Equal({110.0F, 300.0F}, {added.Left, added.Top})
    End Sub

    <Fact>
    Public Sub SelectingAnotherSlideWhileTheShapePickerRunsReportsAChangedSlide()
        Dim original = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim other = _presentation.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank)
        original.Select()
        ' The model is made while the first new slide is selected. Selecting the other slide while
        ' the model lives turns its state to ChangedSlide.
        Using model As New PowerPointSelectionModel(_ppt, Nothing, False, False, PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection)
            other.Select()

            Assert.Equal(PowerPointSelectionModel.SelectionState.ChangedSlide, model.CurrentState)
        End Using
    End Sub

    <Fact>
    Public Sub AutoFitSpacingOfTheGridIsTheMinimumSpacingInTheDisplayedUnit()
        Dim shapes = {AddBox(10, 10, 50, 50), AddBox(300, 20, 50, 50)}
        Dim viewModel As New AutoFormatShapesToGrid.ViewModel(shapes)

        ' Choosing AutoFit sets both custom spacings to the minimum spacing, compared to 4 decimal
        ' places.
        viewModel.SelectedGridSpacing = AutoFormatShapesToGrid.ViewModel.GridSpacing.AutoFit

        Assert.Equal(viewModel.MinRowColumnSpacing, viewModel.CustomRowSpacing, 4)
        Assert.Equal(viewModel.MinRowColumnSpacing, viewModel.CustomColumnSpacing, 4)
    End Sub

    <Fact>
    Public Sub APlaceholderGridWhosePlaceholderIsClearedReportsItMissing()
        Dim shapes = {AddBox(10, 10, 50, 50), AddBox(300, 20, 50, 50)}
        Dim viewModel As New AutoFormatShapesToGrid.ViewModel(shapes)
        viewModel.SelectedGridSizing = AutoFormatShapesToGrid.ViewModel.GridSizing.Placeholder
        ' A placeholder is set and then cleared, and the clearing is the case being checked.
        viewModel.PlaceholderShape = AddBox(100, 100, 300, 200)

        viewModel.PlaceholderShape = Nothing

        Assert.True(viewModel.IsPlaceholderShapeMissing())
    End Sub

    <Fact>
    Public Sub ReplacingContentOfAnInputWithoutAnIDFindsItsShapeByName()
        Dim box = _slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 200, 50)
        box.TextFrame.TextRange.Text = "Old text"

        ' The input names the text box only by its shape name, and ReplaceContent finds the shape
        ' on the slide by that name and replaces its text.
        DMPresLinkPPT.PitchFlair.Presentation.Utils.ReplaceContent(_slide, New List(Of DMPresLinkPPT.PitchFlair.Inputs.InputInfo) From {New DMPresLinkPPT.PitchFlair.Inputs.InputInfo(box.Name, "New text")})

        Assert.Equal("New text", box.TextFrame.TextRange.Text)
    End Sub

    ''' <summary>
    ''' Treats two doubles as equal when they differ by less than 0.01. GetHashCode returns 0 for
    ''' every value, so no two values are kept apart by their hash and Equals alone decides.
    ''' </summary>
    Private Class RoundedComparer
        Implements IEqualityComparer(Of Double)
        Public Overloads Function Equals(x As Double, y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return Math.Abs(x - y) < 0.01
        End Function
        Public Overloads Function GetHashCode(obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            Return 0
        End Function
    End Class
End Class
