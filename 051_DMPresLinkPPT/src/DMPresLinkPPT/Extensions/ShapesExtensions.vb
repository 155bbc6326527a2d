Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.Extensions
    ''' <summary>
    '''   Contains ext methods that make it easier to work with PP slides/shapes
    ''' </summary>
    Public Module ShapesExtensions
        ''' <summary>
        '''   Determines whether a <paramref name="currentShape"/> includes <paramref name="other"/> shape.
        ''' </summary>
        ''' <param name="currentShape">The current shape.</param>
        ''' <param name="other">The other.</param>
        ''' <returns></returns>
        <Extension()>
        Public Function Includes(currentShape As Shape, other As Shape) As Boolean
            ' Containment compares bounding boxes with inclusive edges. A shape with Left 10 and
            ' Width 100 includes one with Left 20 and Width 90, since both end at 110. Two shapes
            ' with equal bounds include each other.
            Return (currentShape.Left <= other.Left AndAlso currentShape.Left + currentShape.Width >= other.Left + other.Width AndAlso
                                  currentShape.Top <= other.Top AndAlso currentShape.Top + currentShape.Height >= other.Top + other.Height)
        End Function

        ''' <summary>
        '''   Gets all shapes from the collection, which current <paramref name="currentShape" /> includes.
        ''' </summary>
        ''' <param name="currentShape">The current shape.</param>
        ''' <param name="allShapes">All shapes.</param>
        ''' <returns></returns>
        <Extension()>
        Public Function GetIncludedShapes(currentShape As Shape, allShapes As Shapes) As IEnumerable(Of Shape)
            Dim includedShapes As List(Of Shape) = New List(Of Shape)

            For index As Integer = 1 To allShapes.Count
                Dim subShape As Shape = allShapes(index)

                ' The shape itself is skipped by Id, since its box always includes itself.
                If subShape.Id <> currentShape.Id AndAlso Includes(currentShape, subShape) Then
                    includedShapes.Add(subShape)
                End If
            Next

            Return includedShapes
        End Function

        ''' <summary>
        '''   Gets all shapes from the collection, which are not nested into any other shapes.
        ''' </summary>
        ''' <param name="allShapes">All shapes.</param>
        ''' <returns></returns>
        <Extension()>
        Public Function GetAllRootShapes(allShapes As Shapes) As IEnumerable(Of Shape)
            Dim rootShapes As List(Of Shape) = New List(Of Shape)
            ' Every shape is compared with every other one, so the cost grows with the square of
            ' the shape count. Shapes with identical bounds include each other, so neither of them
            ' counts as a root.
            For currentShapeIndex As Integer = 1 To allShapes.Count
                Dim currentShape As Shape = allShapes(currentShapeIndex)
                Dim isRoot = True
                For otherShapeIndex As Integer = 1 To allShapes.Count
                    Dim otherShape As Shape = allShapes(otherShapeIndex)

                    If currentShape.Id <> otherShape.Id AndAlso Includes(otherShape, currentShape) Then
                        isRoot = False
                        Exit For
                    End If
                Next

                If isRoot Then
                    rootShapes.Add(currentShape)
                End If
            Next

            Return rootShapes
        End Function
    End Module
End Namespace
