' Orders shapes by position for stacking. The main key is the coordinate on the stacking axis, and
' the other coordinate breaks ties. Right and Down reuse the Left and Up orderings reversed, so
' the rightmost or lowest shape comes first.
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Class ShapesSorter
        Implements IShapesSorter

        Public Function Sort(shapes As IEnumerable(Of Shape), direction As SortDirection) As IEnumerable(Of Shape) Implements IShapesSorter.Sort
            Select Case direction
                Case SortDirection.Left : Return SortLeft(shapes)
                Case SortDirection.Right : Return SortLeft(shapes).Reverse
                Case SortDirection.Up : Return SortUp(shapes)
                Case SortDirection.Down : Return SortUp(shapes).Reverse
            End Select

            ' Reached only for a direction outside the four handled cases.
            Throw New ArgumentOutOfRangeException(NameOf(shapes))
        End Function

        Private Shared Function SortLeft(shapes As IEnumerable(Of Shape)) As IEnumerable(Of Shape)
            ' Leftmost first; shapes with the same Left go top to bottom.
            Return shapes _
                .OrderBy(Function(shape) shape.Left) _
                .ThenBy(Function(shape) shape.Top)
        End Function

        Private Shared Function SortUp(shapes As IEnumerable(Of Shape)) As IEnumerable(Of Shape)
            Return shapes _
                .OrderBy(Function(shape) shape.Top) _
                .ThenBy(Function(shape) shape.Left)
        End Function
    End Class

End Namespace
