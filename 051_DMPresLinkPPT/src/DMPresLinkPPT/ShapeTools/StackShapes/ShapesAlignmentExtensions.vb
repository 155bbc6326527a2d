' Tells whether an alignment lines shapes up along a vertical axis: Left, Right and
' CenterHorizontally return True, and every other value returns False.
Imports System.Runtime.CompilerServices
Imports DMPresLinkPPT.ShapeTools.AlignShapes

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Module ShapesAlignmentExtensions
        <Extension()>
        Public Function IsVertical(alignment As ShapesAlignment) As Boolean
            Return alignment = ShapesAlignment.Left _
                OrElse alignment = ShapesAlignment.Right _
                OrElse alignment = ShapesAlignment.CenterHorizontally
        End Function
    End Module
End Namespace
