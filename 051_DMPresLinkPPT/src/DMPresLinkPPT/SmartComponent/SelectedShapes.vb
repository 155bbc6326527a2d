' Returns the host's current shape selection as an array, or Nothing when no shape range can be
' read.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.SmartComponent
    Public Class SelectedShapes
        Implements Interfaces.ISelectedShapes

        Public Function GetSelectedShapes() As PowerPoint.Shape() Implements Interfaces.ISelectedShapes.GetSelectedShapes
            Dim selectionElements As PowerPoint.ShapeRange = DMPPTLib.SafePPTCalls.TryGetSelectedShapeRange(Nothing)
            ' The Nothing result is passed on; ShapesProcessor's conversion turns it into an empty
            ' array.
            If (selectionElements Is Nothing) Then
                Return Nothing
            End If

            Return selectionElements.Shapes()
        End Function
    End Class
End Namespace
