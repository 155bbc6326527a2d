Imports DMPresLinkPPT.ShapeTools
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The shape picker's selection model on the stand-in PowerPoint, with the add-in connected.
''' </summary>
<Collection("PowerPoint")>
Public Class SelectionModelTests
    Inherits ConnectedPowerPoint

    <Fact>
    Public Sub SelectingAnotherSlideWhileTheShapePickerRunsReportsAChangedSlide()
        Dim original = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim other = _presentation.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank)
        original.Select()
        Using model As New PowerPointSelectionModel(_ppt, Nothing, False, False, PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection)
            other.Select()

            Assert.Equal(PowerPointSelectionModel.SelectionState.ChangedSlide, model.CurrentState)
        End Using
    End Sub

End Class
