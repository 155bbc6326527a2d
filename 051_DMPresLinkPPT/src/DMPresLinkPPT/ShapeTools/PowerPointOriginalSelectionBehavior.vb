' How a new selection relates to the original one: ignore the relation, reject selections inside
' it, or require selections inside it.
Namespace DMPresLinkPPT.ShapeTools
Public Enum PowerPointOriginalSelectionBehavior

    IgnoreRelationToOriginalSelection

    InvalidateSelectionWithinOriginalSelection

    RequireSelectionWithinOriginalSelection

End Enum
End Namespace
