' Lays shapes out edge to edge along one axis. Stack sorts them with the injected sorter and keeps
' the first shape in that order as a fixed anchor. Each following shape is moved to sit just past
' the one before it. Only Left changes for Left/Right, and only Top changes for Up/Down.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Class ShapesStacker
        Implements IShapesStacker

        Private ReadOnly _shapesSorter As IShapesSorter

        Public Sub New(shapesSorter As IShapesSorter)
            Me._shapesSorter = shapesSorter
        End Sub

        Public Function Stack(shapes As IEnumerable(Of Shape), direction As StackDirection, Optional spacing As Single = 0) As IEnumerable(Of Shape) Implements IShapesStacker.Stack
            ' Copying into a list fixes the order now; a deferred sort run again after the shapes
            ' move would order them by their new positions.
            Dim orderedShapes = New List(Of Shape)(_shapesSorter.Sort(shapes, direction.ToSortDirection))
            ' Zero or one shape needs no moving and is returned as sorted.
            If orderedShapes.Count <= 1 Then Return orderedShapes

            Dim firstShape = orderedShapes.First
            Dim shapesTail = orderedShapes.Skip(1)

            ' A direction matching none of these cases moves nothing but still returns the sorted
            ' list.
            Select Case direction
                Case StackDirection.Left : StackLeft(firstShape, shapesTail, spacing)
                Case StackDirection.Right : StackRight(firstShape, shapesTail, spacing)
                Case StackDirection.Up : StackUp(firstShape, shapesTail, spacing)
                Case StackDirection.Down : StackDown(firstShape, shapesTail, spacing)
            End Select
            Return orderedShapes
        End Function

        ''' <summary>
        ''' Example: anchor Left 10, Width 50, spacing 5 gives the next shape Left 65; if that shape
        ''' is 20 wide, the following one starts at 90.
        ''' </summary>
        Private Shared Sub StackLeft(firstShape As Shape, shapesTail As IEnumerable(Of Shape), spacing As Single)
            Dim currentOffset = firstShape.Left + firstShape.Width

            For Each shape In shapesTail
                shape.Left = (currentOffset + spacing)
                currentOffset = shape.Left + shape.Width
            Next
        End Sub

        Private Shared Sub StackRight(firstShape As Shape, shapesTail As IEnumerable(Of Shape), spacing As Single)
            Dim currentOffset = firstShape.Left
            For Each shape In shapesTail
                ' Each shape is placed to the left of the previous one: previous Left 200, width
                ' 30, spacing 5 gives Left 165.
                shape.Left = (currentOffset - shape.Width - spacing)
                currentOffset = shape.Left
            Next
        End Sub

        Private Shared Sub StackUp(firstShape As Shape, shapesTail As IEnumerable(Of Shape), spacing As Single)
            Dim currentOffset = firstShape.Top + firstShape.Height
            For Each shape In shapesTail
                shape.Top = (currentOffset + spacing)
                currentOffset = shape.Top + shape.Height
            Next
        End Sub

        Private Shared Sub StackDown(firstShape As Shape, shapesTail As IEnumerable(Of Shape), spacing As Single)
            Dim currentOffset = firstShape.Top
            For Each shape In shapesTail
                shape.Top = (currentOffset - shape.Height - spacing)
                currentOffset = shape.Top
            Next
        End Sub
    End Class
End Namespace
