Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Office.PowerPoint
Imports DMPresLinkPPT.iGlobal
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports OiRemote = BelreVo.Utilities.Office.OiRemote

Namespace DMPresLinkPPT
''' <summary>
''' Utility class for finding shapes
''' </summary>
Class ShapeRefUtils

    Implements IShapeUtils

    ''' <summary>
    ''' Finds the shape for the given shape ref.
    ''' </summary>
    ''' <param name="shapeRef">The shape ref.</param>
    ''' <param name="openPresentationId">The open Presentation ID.</param>
    ''' <returns>The shape found by the given shape ref.</returns>
    Public Function FindShapeForShapeRef(ByVal shapeRef As ShapeRef, ByVal openPresentationId As String) As PPT.Shape Implements IShapeUtils.FindShapeForShapeRef
        ' A slide id not found in the presentation gives Nothing instead of an exception.
        Dim slide As PPT.Slide = DMPPTLib.SafePPTCalls.TryGetSlideByID(FindPresentationForRef(openPresentationId).Slides, CType(shapeRef.SlideId, Integer))

        If slide Is Nothing Then
            Return Nothing
        End If

        ' The lookup uses the ref's shape id against the slide's shape collection.
        Return PowerPointShapeSelector.FindShapeRecursive(CType(shapeRef.Id, Integer), slide.Shapes)
    End Function

    ''' <summary>
    ''' Finds the <see cref="PPT.Presentation"/> for the given presentation id.
    ''' </summary>
    ''' <param name="openPresentationId">The open document id of the presentation to find. Usually the full path if the file
    ''' has been saved. May be empty if the document is unsaved.</param>
    ''' <returns>A <see cref="PPT.Presentation"/> that matches the <paramref name="openPresentationId"/>.</returns>
    ''' <remarks>This class should probably use the DocModelAddin's method for determining which PowerPoint is the
    ''' Presentation to edit once we've sorted out the linked document model situation.</remarks>
    Private Shared Function FindPresentationForRef(ByVal openPresentationId As String) As PPT.Presentation
        ' An empty id, as for an unsaved document, skips the search; when no open presentation
        ' matches either, the active presentation is returned even if it is a different document.
        If Not String.IsNullOrEmpty(openPresentationId) Then
            For Each presentation As PPT.Presentation In mDOM.HostApp.Presentations

                ' Ids are compared ignoring case, so paths differing only in letter case match.
                If OiRemote.PowerPoint.Helpers.OpenPresentationIdHelper.GetOpenPresentationId(presentation) _
                                              .Equals(openPresentationId, StringComparison.OrdinalIgnoreCase) Then
                    Return presentation
                End If
            Next
        End If

        ' We don't have an easy/accurate way to find the presentation.
        Return mDOM.HostApp.ActivePresentation

    End Function

End Class
End Namespace
