' Builds PowerPoint shapes from a tree of nodes. A LeafShapeNode returns a shape it already holds.
' A GroupShapeNode resolves every child, selects all of them in the active window and groups that
' selection. Because the window's selection is shared state, grouping depends on the order of
' steps inside GetShape.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Friend Class GroupShapeNode
    Implements PowerPointShapeNode
    Private ReadOnly _nestedShapeNodes As List(Of PowerPointShapeNode)

    Public Sub New()
        _nestedShapeNodes = New List(Of PowerPointShapeNode)()
    End Sub

    Public Function GetShape() As Shape Implements PowerPointShapeNode.GetShape

        mDOM.HostApp.ActiveWindow.Selection.Unselect()
        Dim nestedShapes As List(Of Shape) = New List(Of Shape)
        ' All children are resolved before any is selected, because a nested GroupShapeNode's
        ' GetShape clears and rebuilds the selection itself; selecting as you go would lose
        ' earlier picks.
        For Each nestedShapeNode As PowerPointShapeNode In _nestedShapeNodes
            nestedShapes.Add(nestedShapeNode.GetShape())
        Next

        For Each nestedShape As Shape In nestedShapes
            ' msoFalse adds to the current selection instead of replacing it, so after the
            ' Unselect above only these shapes end up selected.
            nestedShape.Select(MsoTriState.msoFalse)
        Next

        Return mDOM.HostApp.ActiveWindow.Selection.ShapeRange.Group()
    End Function

    Public Sub AddNestedShapeNode(ByVal nestedShape As PowerPointShapeNode)
        _nestedShapeNodes.Add(nestedShape)
    End Sub
End Class

Friend Class LeafShapeNode
    Implements PowerPointShapeNode
    Private ReadOnly _shape As Shape

    Public Sub New(ByVal shape As Shape)
        _shape = shape
    End Sub

    Public Function GetShape() As Shape Implements PowerPointShapeNode.GetShape
        Return _shape
    End Function
End Class
End Namespace
