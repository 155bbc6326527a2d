' Operations on smart component shapes: converting title shapes, applying saved widths, selecting
' shapes, checking tags and additional data, and tagging shapes. Tagging returns new shapes, so
' callers continue with the returned shapes rather than the ones they passed in.
Imports System.Collections
Imports System.Collections.Generic

Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.SmartComponent.Interfaces
Public Interface IShapesProcessor

    Function ConvertTitleShapesToSmartComponentShapes(shapes() As Shape) As Shape()

    ''' <summary>
    ''' Takes an untyped IEnumerable, which is why System.Collections is imported, and hands back a
    ''' typed sequence of shapes.
    ''' </summary>
    Function ApplySavedWidth(shapes As IEnumerable) As IEnumerable(Of Shape)

    Sub SelectShapes(shapes As IEnumerable(Of Shape))

    Sub SelectSmartComponentShapes(shapes As IEnumerable(Of Shape))

    Function IsSmartComponentWithAdditionalData(shapes As IEnumerable(Of Shape), dataName As String) As Boolean

    Function IsSingleShapeWithSmartComponentTag(shapes As IEnumerable(Of Shape)) As Boolean

    Function HasTag(shapes As IEnumerable(Of Shape), tag As String) As Boolean

    Function AddTagsToSmartComponentShapesReturningNewShapes(tagger As BelreVo.Utilities.Office.OiRemote.Interfaces.IShapeTagger, shapes As Shape(), componentName As String) As IEnumerable(Of Shape)

End Interface
End Namespace
