' The four directions that the shapes sorter accepts for ordering shapes.
Namespace DMPresLinkPPT.ShapeTools.StackShapes
Public Enum SortDirection

    Up

    Down

    Left

    Right

End Enum
End Namespace
