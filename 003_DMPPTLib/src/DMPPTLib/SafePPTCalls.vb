' Wraps PowerPoint object-model calls that can raise COM errors, turning failures into Nothing,
' False or a no-op, some with logging, so callers can test results instead of catching. Methods
' that take an optional Selection fall back to HostApp.ActiveWindow.Selection, so HostApp must be
' set first. The first-item getters build on the range getters.
Imports System.Collections.Generic
Imports System.Linq
Imports EvtaTra.Utilities
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports System.Diagnostics
Namespace DMPPTLib
Public Class SafePPTCalls
#Region "Ppt Objects"
    <DebuggerStepThrough()>
    Public Shared Function TryGetSelectedShapeRange(Optional sel As PowerPoint.Selection = Nothing) As PowerPoint.ShapeRange
        Try
            ' Reading ShapeRange raises an error when the selection holds no shapes, such as a
            ' slide selection or an empty one; the catch turns that error into Nothing.
            sel = If(sel, HostApp.ActiveWindow.Selection)
            Return sel.ShapeRange
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function TryGetSelectedChildShapeRange(Optional sel As PowerPoint.Selection = Nothing) _
        As PowerPoint.ShapeRange
        Try
            sel = If(sel, HostApp.ActiveWindow.Selection)
            ' HasChildShapeRange is true only when shapes inside a group are selected; otherwise
            ' Nothing is returned rather than the group itself.
            If sel IsNot Nothing AndAlso sel.HasChildShapeRange Then
                Return sel.ChildShapeRange
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function TryGetFirstSelectedShape() As PowerPoint.Shape
        Dim shapeRange = TryGetSelectedShapeRange()
        If shapeRange Is Nothing Then Return Nothing
        ' Office collections are 1-based, so Item(1) is the first selected shape.
        Return shapeRange.Item(1)
    End Function

    Public Shared Function TryGetFirstSelectedSlide() As PowerPoint.Slide
        Dim slideRange = TryGetSelectedSlideRange()
        If slideRange Is Nothing Then Return Nothing
        Return slideRange.Item(1)
    End Function

    <DebuggerStepThrough()>
    Public Shared Function TryGetSelectedSlideRange(Optional sel As PowerPoint.Selection = Nothing) _
        As PowerPoint.SlideRange
        Try
            If sel Is Nothing Then
                sel = HostApp.ActiveWindow.Selection
            End If
            Return sel.SlideRange
        Catch
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()>
    Public Shared Function TryGetSlideByID(slides As PowerPoint.Slides, slideID As Integer) As PowerPoint.Slide
        Try
            ' FindBySlideID raises an error for an ID no longer in the presentation; that case
            ' logs a warning and returns Nothing.
            Return slides.FindBySlideID(slideID)
        Catch ex As Exception
            Logger.LogWarning("Failed to obtain slide with ID: " & slideID, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the slide with the highest SlideIndex, not the last one in range order: a range
    ''' holding slides 5, 2 and 7 returns slide 7. maxSlideIndex starts at 0, so any slide beats it,
    ''' and an empty range returns Nothing.
    ''' </summary>
    Public Shared Function TryGetLastSlideInSlideRange(vSlideRange As PowerPoint.SlideRange) As PowerPoint.Slide
        Try
            Dim slide As PowerPoint.Slide = Nothing
            Dim maxSlideIndex As Integer
            For Each currSlide As PowerPoint.Slide In vSlideRange
                Dim currSlideIndex = currSlide.SlideIndex
                If currSlideIndex > maxSlideIndex Then
                    maxSlideIndex = currSlideIndex
                    slide = currSlide
                End If
            Next
            Return slide
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Try setting the ColorFormat RGB of a shape/range of shapes.  Requires the colorformat value
    ''' be a single type to be able to set value.
    ''' </summary>
    ''' <param name="format"></param>
    ''' <param name="rgbValue"></param>
    ''' <remarks></remarks>
    <DebuggerStepThrough()>
    Public Shared Sub TrySetColorFormatRgb(format As PowerPoint.ColorFormat, rgbValue As Integer)
        Try
            ' Failures are ignored without logging, leaving the format unchanged.
            format.RGB = rgbValue
        Catch
        End Try
    End Sub

    <DebuggerStepThrough()>
    Public Shared Sub SaveAndClosePresentation(vPresentation As PowerPoint.Presentation)
        Try
            ' Saving writes pending changes to disk, so Close does not show the save prompt.
            vPresentation.Save()
            vPresentation.Close()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    <DebuggerStepThrough()>
    Public Shared Function TryGetActivePresentation(app As PowerPoint.Application) As PowerPoint.Presentation
        Try
            Return app.ActivePresentation
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()>
    Public Shared Function GetShapeRangeByIds(sourceSlide As PowerPoint.Slide,
                                              shapeIds As IReadOnlyCollection(Of Integer)) _
        As PowerPoint.ShapeRange
        If sourceSlide Is Nothing Then
            Throw New ArgumentNullException("sourceSlide")
        End If
        If shapeIds Is Nothing Then
            Throw New ArgumentNullException("shapeIds")
        End If
        If shapeIds.Count = 0 Then
            Throw New ArgumentOutOfRangeException("shapeIds", "ShapeRange must contain at least one shape.")
        End If


        Try
            ' Scans shape positions 1 to Count and keeps each position whose Id is in shapeIds, so
            ' the range follows slide order, not request order. For example, shapes with Ids 10,
            ' 11 and 12 and shapeIds {12, 10} give positions {1, 3}.
            Dim iid = (From sid In Enumerable.Range(1, sourceSlide.Shapes.Count)
                       Where shapeIds.Any(Function(id) sourceSlide.Shapes.Item(sid).Id = id)).ToArray

            If iid.Length = 0 Then
                Logger.LogError("Failed to obtain shapes with the specified IDs")
                Return Nothing
            End If
            ' Missing IDs still yield a partial range. A duplicated ID in shapeIds also makes the
            ' counts differ and triggers this warning even when every shape was found.
            If iid.Length <> shapeIds.Count Then
                Logger.LogWarning("Failed to obtain some shape(s) with provided IDs")
            End If
            Return sourceSlide.Shapes.Range(iid)
        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
            Return Nothing
        End Try

    End Function

    <DebuggerStepThrough()>
    Public Shared Function TryGetShapeParent(shape As PowerPoint.Shape) As PowerPoint.Slide
        Dim result As PowerPoint.Slide = Nothing
        Try
            ' TryCast yields Nothing when the parent is not a Slide, for example a shape on a
            ' master or layout; errors are also ignored.
            result = TryCast(shape.Parent, PowerPoint.Slide)
        Catch ex As Exception
        End Try
        Return result
    End Function


    <DebuggerStepThrough()>
    Public Shared Function TryGetParentGroupOfShape(shape As PowerPoint.Shape) As PowerPoint.Shape
        Try
            ' ParentGroup is read only for shapes inside a group; a top-level shape returns
            ' Nothing without an error.
            Return If(shape.Child = Core.MsoTriState.msoTrue, shape.ParentGroup, Nothing)
        Catch ex As Exception
            Logger.LogError("Unable to access ParentGroup of child Shape", ex)
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()>
    Public Shared Function TryGetParentGroupOfShapeRange(shapeRange As PowerPoint.ShapeRange) As PowerPoint.Shape
        Try
            Return If(shapeRange.Child = Core.MsoTriState.msoTrue, shapeRange.ParentGroup, Nothing)
        Catch ex As Exception
            Logger.LogError("Unable to access ParentGroup of child ShapeRange", ex)
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()>
    Public Shared Sub TrySetFontNameAscii(target As PowerPoint.Font, fontName As String)
        Try
            target.NameAscii = fontName
        Catch
        End Try
    End Sub

    <DebuggerStepThrough()>
    Public Shared Function CanAutomateDocument(vPresentation As PowerPoint.Presentation) As Boolean
        Try
            ' Reading Saved serves only as a probe, and its value is discarded. If the
            ' presentation cannot be reached through automation, the read throws and False is
            ' returned.
            Dim isSaved = vPresentation.Saved
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region

End Class
End Namespace
