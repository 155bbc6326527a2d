' Switches a preslinked smart component to a different component by retagging it and its title
' through the shape tagger. The same method then restores saved widths and refreshes the links of
' the resulting shapes. It returns their references, and logs and rethrows any failure.
Imports System.Linq
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports BelreVo.Utilities.Office.OiRemote.Interfaces
Imports DMInterfaces.Pitchbook
Imports DMInterfaces
Imports DMPresLinkPPT.SmartComponent.Interfaces
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office.Interfaces
Imports BelreVo.Utilities.Office.SmartComponent
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.SmartComponent
    Public Class SwitchSmartComponent
        Private _shapeTagger As IShapeTagger
        Private _shapesProcess As IShapesProcessor
        Private _iGlobal As iGlobal
        Private _updateLink As IUpdateLinksForOIRemote

        ''' <summary>
        ''' The switcher iGlobal uses: the host's shape tagger and shapes, and iGlobal's link refresh.
        ''' </summary>
        Public Sub New(iGlobalInstance As iGlobal)
            ' The tagger and the processor's SmartComponentData each get their own ShapeTagger
            ' over mDOM.HostApp. The link refresher is built around the same iGlobal.
            Me.New(New BelreVo.Utilities.Office.OiRemote.PowerPoint.ShapeTagger(mDOM.HostApp),
                   New ShapesProcessor(New SmartComponentData(New BelreVo.Utilities.Office.OiRemote.PowerPoint.ShapeTagger(mDOM.HostApp))),
                   iGlobalInstance, New UpdateLinksForOIRemote(iGlobalInstance))
        End Sub

        Public Sub New(shapeTagger As IShapeTagger, shapesProcess As IShapesProcessor, iGlobalInstance As iGlobal, updateLink As IUpdateLinksForOIRemote)
            _shapeTagger = shapeTagger
            _shapesProcess = shapesProcess
            _iGlobal = iGlobalInstance
            _updateLink = updateLink
        End Sub

        ''' <summary>
        ''' Unlike ShapesProcessor, these references carry the shape's name as well as its Id and
        ''' parent SlideID.
        ''' </summary>
        Private Shared Function ConvertToShapeRef(from As PowerPoint.Shape()) As ShapeRef()
            Dim result As New List(Of ShapeRef)
            For Each shape In from
                Dim slide As PowerPoint.Slide = shape.Parent
                result.Add(New ShapeRef(shape.Id.ToString(), shape.Name, slide.SlideID.ToString()))
            Next
            Return result.ToArray()
        End Function

        Public Function PerformSwitch(shape As ShapeRef, selectedComponent As String) As ShapeRef()
            Dim result As ShapeRef() = Array.Empty(Of ShapeRef)()
            Try
                Dim newShapes As IEnumerable(Of PowerPoint.Shape) = _shapeTagger.AddTagsToPreslinkedComponentAndTitle(shape, selectedComponent).AsEnumerable()
                ' Widths are changed in place on the shapes, so the returned list is not needed
                ' here.
                _shapesProcess.ApplySavedWidth(newShapes)
                result = ConvertToShapeRef(newShapes.ToArray())
                ' Only the newly tagged shapes are refreshed, with the Silent option set.
                _updateLink.UpdateLinkItemsForOIRemote(result, New RefreshShapeLinksOptions With {.Silent = True})
            Catch ex As Exception
                Logger.LogError("Failed to switch smart component", ex)
                ' Rethrown after logging, so the empty initial result is returned only when the
                ' tagger produced no shapes.
                Throw
            End Try

            Return result
        End Function
    End Class
End Namespace
