' Maps between selected shapes and smart component shapes, using ISmartComponentData to decide
' what counts as a component, a title, a saved width or additional data. Callers usually convert a
' selection first, then tag the converted shapes, select the results and finally apply saved
' widths. Every check is delegated per shape to the data object, and the shapes themselves are
' changed only by tagging, resizing and selection.
Imports System.Collections.Generic
Imports System.Linq
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT.SmartComponent.Interfaces
Imports BelreVo.Utilities.Office.SmartComponent
Imports BelreVo.Utilities.Office.PowerPoint
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.SmartComponent
    Public Class ShapesProcessor
        Implements IShapesProcessor

        Private _smartComponentData As ISmartComponentData

        Public Sub New(smartComponentData As ISmartComponentData)
            _smartComponentData = smartComponentData
        End Sub

        ''' <summary>
        ''' Scans every shape on the title's parent slide and returns the first whose data refers to
        ''' the title's Id as a string, or Nothing if none does.
        ''' </summary>
        Private Function CheckAndGetAssociatedSmartComponent(titleShape As PowerPoint.Shape) As PowerPoint.Shape
            Dim slide As PowerPoint.Slide = titleShape.Parent
            Dim titleShapeId As String = titleShape.Id.ToString()
            For Each shape As PowerPoint.Shape In slide.Shapes
                If _smartComponentData.RefersToTitle(shape, titleShapeId) Then Return shape
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A component shape is kept as it is, a title is replaced by its component, and any other
        ''' shape is dropped.
        ''' </summary>
        Public Function ConvertTitleShapesToSmartComponentShapes(shapes As PowerPoint.Shape()) As PowerPoint.Shape() Implements IShapesProcessor.ConvertTitleShapesToSmartComponentShapes
            Dim result As New HashSet(Of PowerPoint.Shape)
            ' Nothing in gives an empty array out, so callers never have to check for Nothing.
            If shapes Is Nothing Then
                Return result.ToArray()
            End If
            ' The set drops repeats it treats as equal. Its enumeration order is not guaranteed,
            ' so the result need not follow the selection order.
            For Each shape As PowerPoint.Shape In shapes
                If _smartComponentData.IsSmartComponentContentShape(shape) Then
                    result.Add(shape)
                Else
                    Dim smartComponentShape As PowerPoint.Shape = CheckAndGetAssociatedSmartComponent(shape)
                    If smartComponentShape IsNot Nothing Then
                        result.Add(smartComponentShape)
                    End If
                End If
            Next
            Return result.ToArray()
        End Function

        Public Function AddTagsToSmartComponentShapesReturningNewShapes(tagger As BelreVo.Utilities.Office.OiRemote.Interfaces.IShapeTagger, shapes As PowerPoint.Shape(), componentName As String) As IEnumerable(Of PowerPoint.Shape) Implements IShapesProcessor.AddTagsToSmartComponentShapesReturningNewShapes
            Dim result As IEnumerable(Of PowerPoint.Shape) = New PowerPoint.Shape() {}
            For Each shape As PowerPoint.Shape In shapes
                ' The ShapeRef is built from the shape Id, an empty name and the parent slide's
                ' SlideID.
                Dim slideGuid As String = CType(shape.Parent, PowerPoint.Slide).SlideID.ToString()
                Dim newElements As PowerPoint.Shape() = tagger.AddTagsToPreslinkedComponentAndTitle(New ShapeRef(shape.Id.ToString(), "", slideGuid), componentName)
                ' The tagger runs eagerly for each shape; only the joining of its arrays is
                ' deferred.
                result = result.Concat(newElements)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Accepts a non-generic IEnumerable, so a slide's Shapes collection can be passed
        ''' directly.
        ''' </summary>
        Public Function ApplySavedWidth(shapes As IEnumerable) As IEnumerable(Of PowerPoint.Shape) Implements IShapesProcessor.ApplySavedWidth
            Dim newShapes As IList(Of PowerPoint.Shape) = New List(Of PowerPoint.Shape)
            For Each shape As PowerPoint.Shape In shapes
                Dim width As Single
                Dim has As Boolean = _smartComponentData.TryGetWidth(shape, width)
                ' Shapes with no saved width are left untouched and are not returned.
                If has Then
                    shape.Width = width
                    ' The DMSHAPEWIDTH tag is removed once its width has been applied.
                    shape.Tags.Delete("DMSHAPEWIDTH")
                    newShapes.Add(shape)
                End If
            Next
            Return newShapes
        End Function

        Public Sub SelectShapes(shapes As IEnumerable(Of PowerPoint.Shape)) Implements IShapesProcessor.SelectShapes
            Dim firstShape As Boolean = True
            For Each shape In shapes
                ' The first shape is selected with replace set to true, which clears the existing
                ' selection. Later shapes use false and are added to it. An empty input leaves the
                ' selection unchanged.
                shape.Select(CType(If(firstShape, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse), Microsoft.Office.Core.MsoTriState))
                firstShape = False
            Next
        End Sub

        ''' <summary>
        ''' Same pattern as SelectShapes, but non-component shapes are skipped, so the selection is
        ''' replaced only once a component is found.
        ''' </summary>
        Public Sub SelectSmartComponentShapes(shapes As IEnumerable(Of PowerPoint.Shape)) Implements IShapesProcessor.SelectSmartComponentShapes
            Dim firstShape As Boolean = True
            For Each shape In shapes
                If _smartComponentData.IsSmartComponentContentShape(shape) Then
                    shape.Select(CType(If(firstShape, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse), Microsoft.Office.Core.MsoTriState))
                    firstShape = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' True as soon as one shape reports the named additional data.
        ''' </summary>
        Public Function IsSmartComponentWithAdditionalData(shapes As IEnumerable(Of PowerPoint.Shape), dataName As String) As Boolean Implements IShapesProcessor.IsSmartComponentWithAdditionalData
            For Each shape In shapes
                If _smartComponentData.IsSmartComponentWithAdditionalData(shape, dataName) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Example: with two shapes the count check returns False without consulting the data
        ''' object.
        ''' </summary>
        Public Function IsSingleShapeWithSmartComponentTag(shapes As IEnumerable(Of PowerPoint.Shape)) As Boolean Implements IShapesProcessor.IsSingleShapeWithSmartComponentTag
            If shapes Is Nothing Then
                Return False
            End If

            If shapes.Count <> 1 Then
                Return False
            End If

            Return _smartComponentData.IsSmartComponentContentShape(shapes(0))
        End Function

        ''' <summary>
        ''' True when at least one shape has the tag; Nothing or an empty input gives False.
        ''' </summary>
        Public Function HasTag(shapes As IEnumerable(Of PowerPoint.Shape), tag As String) As Boolean Implements IShapesProcessor.HasTag
            If shapes Is Nothing Then
                Return False
            End If

            For Each shape In shapes
                If shape.HasTag(tag) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
