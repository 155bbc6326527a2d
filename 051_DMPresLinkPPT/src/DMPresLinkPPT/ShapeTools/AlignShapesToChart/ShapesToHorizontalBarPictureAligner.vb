' Places shapes beside a picture of a bar chart using the position rates stored in its source
' landmark, since a picture has no axes to measure.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports DMVBLibB

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class ShapesToHorizontalBarPictureAligner
        Implements IShapesToChartAligner

        Public Sub AlignBy(options As AlignShapesOptionsViewModel) Implements IShapesToChartAligner.AlignBy
            Dim sourceLink As iSrcLM = ShapesToChartAlignmentController.GetSourceLandmark(options.ChartShape)

            ' The rates are fractions of the picture's size, so they scale with however the
            ' picture was resized.
            Dim positionLeft = options.ChartShape.Left + sourceLink.ChartAlignFixedStartRate * options.ChartShape.Width

            For i As Integer = 0 To Math.Min(sourceLink.ChartAlignPositionRates.Count, options.ShapesToAlign.Count) - 1
                Dim shapeToAlign As PowerPoint.Shape = options.ShapesToAlign(i)
                ' Brought to front so the shapes stay visible over the picture.
                shapeToAlign.ZOrder(MsoZOrderCmd.msoBringToFront)
                shapeToAlign.Top = options.ChartShape.Top + sourceLink.ChartAlignPositionRates(i) * options.ChartShape.Height - shapeToAlign.Height / 2
                shapeToAlign.Left = positionLeft - shapeToAlign.Width - options.ConvertedSpacing
            Next
        End Sub
    End Class
End Namespace
