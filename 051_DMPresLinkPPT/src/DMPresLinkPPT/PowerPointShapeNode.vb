' Contract for the nodes of a shape tree, each of which yields one PowerPoint Shape from GetShape.
Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT
Friend Interface PowerPointShapeNode

    Function GetShape() As Shape

End Interface
End Namespace
