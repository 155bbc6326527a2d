' Lists the three ways two selected shapes can be swapped.
Namespace DMPresLinkPPT.ShapeTools.SwapShapes.Models
Public Enum SwapAction
    TopAndLeftPosition
    CenterPosition
    PositionAndSize
End Enum
End Namespace
