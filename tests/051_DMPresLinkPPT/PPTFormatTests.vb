Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The Shape Properties form (fPPTFormat, RalroMexPowerPoint.ShowPPTFormat): its control is WPF,
''' so the work its buttons hand to the add-in is driven here on the selected shapes of the
''' stand-in PowerPoint, with the add-in connected as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class PPTFormatTests
    Inherits ConnectedPowerPoint

    ''' <summary>
    ''' xUnit makes a new instance of the class for each fact, so each test works on a blank slide
    ''' of its own, inserted at index 1 of the shared presentation.
    ''' </summary>
    Private ReadOnly _slide As PowerPoint.Slide

    Public Sub New()
        _slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
    End Sub

    ''' <summary>
    ''' Adds a 100x50 rectangle at (10, 20) and a 40x30 one at (300, 200), then selects both by
    ''' name. The presentation's first window is activated first, so the selection lands in this
    ''' presentation even after a test has opened another one. The shapes are returned in the order
    ''' they were added.
    ''' </summary>
    Private Function SelectTwoShapes() As PowerPoint.Shape()
        Dim first = _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 20, 100, 50)
        Dim second = _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 300, 200, 40, 30)
        _presentation.Windows(1).Activate()
        _slide.Shapes.Range(New Object() {first.Name, second.Name}).Select()
        Return {first, second}
    End Function

    <Fact>
    Public Sub AStandardShapesFormatsArePickedUpAndAppliedToTheSelectedShapes()
        ' The handler is requested through the director before the template is loaded, and the
        ' object it returns is not kept.
        Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_ppt, "RalroMexPowerPoint.GetDMCoiHandler")
        mPPTDLL.EnsureTemplateLoaded(False, False)
        Dim folder As String = mDOM.Template.FolderPath
        Directory.CreateDirectory(folder)
        Dim standard = _ppt.Presentations.Add()
        Dim accent = standard.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank).Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 10, 10)
        accent.Name = "Accent box"
        accent.Fill.ForeColor.RGB = &HFF0000
        accent.Line.Weight = 3
        ' StandardFormats finds the file here under the name Standard Shapes.potx in the template
        ' folder. The Finally removes it and the .json beside it.
        standard.SaveAs(Path.Combine(folder, "Standard Shapes.potx"))
        Try
            Dim shapes = SelectTwoShapes()

            ' The saved file holds one slide with one shape, listed under the name it was given.
            ' StandardFormatShape fetches that shape by slide ID and shape name, and ApplyFormats
            ' copies its fill and line weight onto both selected shapes.
            Dim formats = iGlobal.StandardFormats(False)
            Dim slide = Assert.Single(formats.Slides)
            Dim listed = Assert.Single(slide.Shapes)
            Assert.Equal("Accent box", listed.DMShapeName)
            Dim source = iGlobal.StandardFormatShape(False, slide.ID, listed.Name)
            Assert.True(iGlobal.ApplyFormats(source, iGlobal.SelectedPPTShapes()))

            Assert.Equal({&HFF0000, &HFF0000}, {shapes(0).Fill.ForeColor.RGB, shapes(1).Fill.ForeColor.RGB})
            Assert.Equal({3.0F, 3.0F}, {shapes(0).Line.Weight, shapes(1).Line.Weight})
        Finally
            standard.Close()
            File.Delete(Path.Combine(folder, "Standard Shapes.potx"))
            File.Delete(Path.Combine(folder, "Standard Shapes.json"))
        End Try
    End Sub

    <Fact>
    Public Sub UserDefinedFormatsAreTheOnesPickedUpLastFromTheSelection()
        Dim shapes = SelectTwoShapes()
        shapes(0).Fill.ForeColor.RGB = &H00FF00
        ' Only the green shape is selected when formats are picked up, so the pick-up reads from
        ' it alone.
        shapes(0).Select()
        Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_ppt, "RalroMexPowerPoint.PickupFormats")
        Dim target = _slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 5, 5)
        target.Select()

        ' With a Nothing source, ApplyFormats takes the formats picked up last instead of a
        ' standard shape.
        Assert.True(iGlobal.ApplyFormats(Nothing, iGlobal.SelectedPPTShapes()))

        Assert.Equal(&H00FF00, target.Fill.ForeColor.RGB)
    End Sub

    <Fact>
    Public Sub TheSelectedShapesMoveToTheNewPositionByTheirEdgeOrMiddle()
        Dim shapes = SelectTwoShapes()

        ' (True, True) places a shape by its vertical middle. Moving to 100 sets Top to 100 - 50 /
        ' 2 = 75 for the 50-high shape and 100 - 30 / 2 = 85 for the 30-high one. (False, False)
        ' places a shape by its left edge, so Left becomes 50 for both. ShapePosition reads the
        ' middle back as 100.
        For Each shape As PowerPoint.Shape In iGlobal.SelectedPPTShapes()
            iGlobal.SetShapePosition(shape, True, True, 100)
            iGlobal.SetShapePosition(shape, False, False, 50)
        Next

        Assert.Equal({75.0F, 50.0F, 85.0F, 50.0F}, {shapes(0).Top, shapes(0).Left, shapes(1).Top, shapes(1).Left})
        Assert.Equal(100.0F, iGlobal.ShapePosition(shapes(1), True, True))
    End Sub

    <Fact>
    Public Sub ALockedRatioScalesTheSideThatIsNotGiven()
        Dim shapes = SelectTwoShapes()

        ' With the ratio locked, the height follows the width: 100x50 widened to 200 becomes
        ' 200x100. Unlocked, the 40x30 shape widens to 80 and keeps its height of 30.
        iGlobal.SetShapeSize(shapes(0), 200, Nothing, True)
        iGlobal.SetShapeSize(shapes(1), 80, Nothing, False)

        Assert.Equal({200.0F, 100.0F}, {shapes(0).Width, shapes(0).Height})
        Assert.Equal({80.0F, 30.0F}, {shapes(1).Width, shapes(1).Height})
    End Sub

End Class
