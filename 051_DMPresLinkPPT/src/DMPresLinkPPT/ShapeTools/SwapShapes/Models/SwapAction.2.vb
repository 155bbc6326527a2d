Namespace DMPresLinkPPT.ShapeTools.SwapShapes.Models
''' <summary>
''' Members take 0, 1 and 2 in declaration order.
''' </summary>
Public Enum SwapAction

    TopAndLeftPosition

    CenterPosition

    PositionAndSize

End Enum
End Namespace
