' Aligns a set of shapes relative to a reference shape along one ShapesAlignment edge or center.
Imports System.Collections.Generic

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.ShapeTools.AlignShapes
Public Interface IShapesAligner

    Sub AlignBy(shape As Shape, shapesToAlign As IEnumerable(Of Shape), alignment As ShapesAlignment)

End Interface
End Namespace
