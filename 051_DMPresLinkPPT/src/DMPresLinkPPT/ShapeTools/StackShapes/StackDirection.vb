' Four directions for stacking shapes, kept as a separate type from the sorter's SortDirection.
Namespace DMPresLinkPPT.ShapeTools.StackShapes
Public Enum StackDirection

    Up

    Down

    Left

    Right

End Enum
End Namespace
