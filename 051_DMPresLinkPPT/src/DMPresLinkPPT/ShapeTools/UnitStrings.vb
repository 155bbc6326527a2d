' Short unit suffixes for centimeters and inches, shared as compile-time constant strings.
Namespace DMPresLinkPPT.ShapeTools
Public Module UnitStrings

    Public Const Centimeters As String = "cm"

    Public Const Inches As String = "in"

End Module
End Namespace
