' Moves a set of PowerPoint shapes so they line up with one reference shape along a chosen edge or
' centre line. AlignBy is the entry point: it passes the request to AlignShapes, which picks one
' helper by the alignment value, and any exception is logged and then rethrown to the caller. Each
' helper reads the reference position once before its loop and then sets only Top or only Left on
' every shape, so sizes never change and the reference itself is left alone.
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Collections.Generic

Namespace DMPresLinkPPT.ShapeTools.AlignShapes
Public Class ShapesAligner
    Implements DMPresLinkPPT.ShapeTools.AlignShapes.IShapesAligner

    Public Sub AlignBy(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape), ByVal alignment As ShapesAlignment) Implements DMPresLinkPPT.ShapeTools.AlignShapes.IShapesAligner.AlignBy
        ' The log entry names the requested alignment, and the bare Throw passes the original
        ' exception and its stack on unchanged.
        Try
            AlignShapes(shape, shapesToAlign, alignment)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError($"Failed to align shapes with the {alignment} alignment.", ex)
            Throw
        End Try
    End Sub

    Private Shared Sub AlignShapes(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape), alignment As ShapesAlignment)
        ' Values with no matching case fall through to Case Else and move nothing, without raising
        ' an error.
        Select Case alignment
            Case ShapesAlignment.Top
                AlignShapesToTop(shape, shapesToAlign)
            Case ShapesAlignment.Bottom
                AlignShapesToBottom(shape, shapesToAlign)
            Case ShapesAlignment.CenterVertically
                AlignShapesCenterVertically(shape, shapesToAlign)
            Case ShapesAlignment.Left
                ' The Left case calls the helper that copies the reference's Left onto each shape,
                ' and the CenterHorizontally case calls the helper that centres them, so go by the
                ' helper bodies rather than their names.
                AlignShapesCenterHorizontally(shape, shapesToAlign)
            Case ShapesAlignment.Right
                AlignShapesToRight(shape, shapesToAlign)
            Case ShapesAlignment.CenterHorizontally
                AlignShapesToLeft(shape, shapesToAlign)
            Case Else

                ' Do nothing
        End Select
    End Sub

    Private Shared Sub AlignShapesToTop(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))

        Dim topPosition As Single = shape.Top
        For Each shapeToAlign As Shape In shapesToAlign
            shapeToAlign.Top = topPosition
        Next
    End Sub

    Private Shared Sub AlignShapesToBottom(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))

        ' For a reference with Top 100 and Height 50, the bottom edge is 150, so a shape 20 high
        ' gets Top 130.
        Dim bottomPosition As Single = shape.Top + shape.Height
        For Each shapeToAlign As Shape In shapesToAlign
            shapeToAlign.Top = bottomPosition - shapeToAlign.Height
        Next
    End Sub

    Private Shared Sub AlignShapesCenterVertically(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))

        ' For a reference with Top 100 and Height 50, the centre is at 125, so a shape 20 high
        ' gets Top 115.
        Dim VCenterPosition As Single = shape.Top + shape.Height / 2
        For Each shapeToAlign As Shape In shapesToAlign
            shapeToAlign.Top = VCenterPosition - shapeToAlign.Height / 2
        Next
    End Sub


    Private Shared Sub AlignShapesToLeft(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))
        ' This centres each shape horizontally on the reference: a reference with Left 40 and
        ' Width 100 has its centre at 90, so a shape 30 wide gets Left 75.
        Dim hCenterPosition As Single = shape.Left + shape.Width / 2
        For Each shapeToAlign As Shape In shapesToAlign
            Dim newLeftPosition As Single = hCenterPosition - shapeToAlign.Width / 2
            shapeToAlign.Left = newLeftPosition
        Next
    End Sub

    Private Shared Sub AlignShapesToRight(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))
        ' The shapes' right edges are matched: with reference Left 40 and Width 100, a shape 30
        ' wide gets Left 110.
        Dim rightPosition As Single = shape.Left + shape.Width
        For Each shapeToAlign As Shape In shapesToAlign
            Dim newLeftPosition As Single = rightPosition - shapeToAlign.Width
            shapeToAlign.Left = newLeftPosition
        Next
    End Sub

    Private Shared Sub AlignShapesCenterHorizontally(ByVal shape As Shape, ByVal shapesToAlign As IEnumerable(Of Shape))
        Dim leftPosition As Single = shape.Left
        For Each shapeToAlign As Shape In shapesToAlign
            shapeToAlign.Left = leftPosition
        Next
    End Sub

End Class
End Namespace
