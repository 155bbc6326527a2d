' Places shapes under a picture of a column chart using the stored position rates, centring each
' shape horizontally on its rate of the picture width.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports DMVBLibB

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class ShapesToVerticalColumnPictureAligner
        Implements IShapesToChartAligner

        Public Sub AlignBy(options As AlignShapesOptionsViewModel) Implements IShapesToChartAligner.AlignBy
            Dim sourceLink As iSrcLM = ShapesToChartAlignmentController.GetSourceLandmark(options.ChartShape)

            ' The fixed start rate marks the vertical anchor as a fraction of the picture height.
            Dim positionTop = options.ChartShape.Top + sourceLink.ChartAlignFixedStartRate * options.ChartShape.Height

            ' Only as many shapes as there are stored rates are moved; any extra shapes stay where
            ' they are.
            For i As Integer = 0 To Math.Min(sourceLink.ChartAlignPositionRates.Count, options.ShapesToAlign.Count) - 1
                Dim shapeToAlign As PowerPoint.Shape = options.ShapesToAlign(i)
                shapeToAlign.ZOrder(MsoZOrderCmd.msoBringToFront)
                shapeToAlign.Top = positionTop + options.ConvertedSpacing
                shapeToAlign.Left = options.ChartShape.Left + sourceLink.ChartAlignPositionRates(i) * options.ChartShape.Width - shapeToAlign.Width / 2
            Next
        End Sub
    End Class
End Namespace
