' Edges and centers that the shapes aligner accepts when aligning shapes to a reference shape.
Namespace DMPresLinkPPT.ShapeTools.AlignShapes
Public Enum ShapesAlignment

    Top

    Bottom

    CenterHorizontally

    CenterVertically

    Left

    Right

End Enum
End Namespace
