' Returns the given shapes ordered according to a SortDirection value.
Imports System.Collections.Generic

Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.ShapeTools.StackShapes
Public Interface IShapesSorter

    Function Sort(shapes As IEnumerable(Of Shape), direction As SortDirection) As IEnumerable(Of Shape)

End Interface
End Namespace
