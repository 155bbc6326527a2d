' Pastes each slide of a source presentation into its own copy of a placeholder shape on the
' target deck. Fit walks the source slides in order. The first fills the placeholder it was given,
' and each later one gets a new slide inserted right after the last target slide, carrying a
' duplicate of the placeholder. CopyShapesFromSlideIntoPlaceholder pastes that slide's shapes and
' centres them over the placeholder. Fit returns the slide index and shape index of every
' placeholder it filled.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports DMPresLinkPPT.Interfaces
Imports DMPresLinkPPT.Extensions
Imports DMPresLinkPPT.ShapeTools
Imports DMPPTLib
Imports EvtaTra.Utilities
Namespace DMPresLinkPPT.Services
    Public Class SimplePlaceholderFitter
        Implements IPlaceholderFitter

        Public ReadOnly Property PlaceholderType As MsoShapeType? Implements IPlaceholderFitter.PlaceholderType
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SourceShapesMustBePreGrouped As Boolean _
            Implements IPlaceholderFitter.SourceShapesMustBePreGrouped
            Get
                Return False
            End Get
        End Property

        Public Function Fit(sourcePresentation As PowerPoint.Presentation, targetPresentation As PowerPoint.Presentation, targetSlide As PowerPoint.Slide, targetPlaceholder As PowerPoint.Shape, rootShapesWereGrouped As Boolean) As IEnumerable(Of (Integer, Integer)) Implements IPlaceholderFitter.Fit
            Dim copiedTargetSlides As New List(Of (Integer, Integer))

            If sourcePresentation Is Nothing Then
                Throw New ArgumentNullException(NameOf(sourcePresentation))
            End If

            Try
                Dim slideCount As Integer = sourcePresentation.Slides.Count
                For i As Integer = 1 To slideCount
                    Dim sourceSlide As PowerPoint.Slide = sourcePresentation.Slides(i)

                    If i > 1 Then
                        targetSlide = BelreVo.Utilities.Office.PowerPoint.Extensions.AddBlankSlideWithPlaceholder(targetPresentation, targetSlide.SlideIndex + 1, targetPlaceholder, AddressOf ShapeToolsUtilities.DuplicateShapeOnSlide)
                        ' The duplicate is taken to be the last shape on the new slide, so the
                        ' next paste and the recorded index both refer to it.
                        targetPlaceholder = targetSlide.Shapes(targetSlide.Shapes.Count)
                    End If

                    copiedTargetSlides.Add((targetSlide.SlideIndex, targetSlide.FindShapeIndex(targetPlaceholder.Id)))

                    CopyShapesFromSlideIntoPlaceholder(sourceSlide, targetSlide, targetPlaceholder)

                    ' Released on each pass so references to source slides don't build up over a
                    ' long deck.
                    Marshal.ReleaseComObject(sourceSlide)
                Next
            Catch ex As Exception
                Logger.LogError(Err.Description, ex)
                Throw
            End Try

            Return copiedTargetSlides
        End Function

        Private Shared Sub CopyShapesFromSlideIntoPlaceholder(sourceSlide As PowerPoint.Slide, targetSlide As PowerPoint.Slide, targetPlaceholder As PowerPoint.Shape)
            Try
                Dim insertedShapeRange As PowerPoint.ShapeRange = sourceSlide.CopyPasteAllShapes(targetSlide, 5, False)

                ' Loose shapes are grouped so they move as one block and keep their layout while
                ' centred, then ungrouped again.
                If Not ShapeToolsUtilities.AreAllShapesInOneGroup(insertedShapeRange) Then
                    Dim group As PowerPoint.Shape = insertedShapeRange.Group
                    AlignShapesToTable.Operation.CenterShapeOverShape(group, targetPlaceholder)
                    If group.Type = MsoShapeType.msoGroup Then
                        group.Ungroup()
                    End If
                    Marshal.ReleaseComObject(group)
                Else
                    AlignShapesToTable.Operation.CenterShapeOverShape(insertedShapeRange(1), targetPlaceholder)
                End If

                Marshal.ReleaseComObject(insertedShapeRange)
            Catch ex As Exception
                ' Logged and swallowed, so Fit goes on to the next source slide.
                Logger.LogError("Error insert slide shapes into placeholder.", ex)
            End Try
        End Sub
    End Class
End Namespace
