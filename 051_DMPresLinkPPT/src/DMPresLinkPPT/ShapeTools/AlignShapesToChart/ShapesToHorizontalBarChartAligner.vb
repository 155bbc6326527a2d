' Places shapes beside a native PowerPoint bar chart, one per category. Each shape is centred on
' its category's band and right-aligned to the left of the chart's axis or legend.
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class ShapesToHorizontalBarChartAligner
        Implements IShapesToChartAligner

        Public Sub AlignBy(options As AlignShapesOptionsViewModel) Implements IShapesToChartAligner.AlignBy
            Dim chart As PowerPoint.Chart = options.ChartShape.Chart
            Dim length = ShapesToChartAlignmentController.FindLengthOfPPTSeriesXValues(chart)
            ' Band height per category; for example, an inside height of 200 with 4 categories
            ' gives bands of 50.
            Dim eachSlideHeight = chart.PlotArea.InsideHeight / length
            Dim categoryAxis = CType(chart.Axes(PowerPoint.XlAxisType.xlCategory, PowerPoint.XlAxisGroup.xlPrimary), PowerPoint.Axis)

            Dim horizontalCenterLine As Double = options.ChartShape.Top + chart.ChartArea.Top + chart.PlotArea.InsideTop
            ' Without reversed plot order the first category sits at the bottom, so counting
            ' starts from the plot's bottom edge and goes upward.
            If categoryAxis Is Nothing OrElse Not categoryAxis.ReversePlotOrder Then horizontalCenterLine += chart.PlotArea.InsideHeight

            Dim anchorHorizontalPosition As Double = options.ChartShape.Left
            If chart.HasLegend AndAlso chart.Legend.Position = PowerPoint.XlLegendPosition.xlLegendPositionLeft Then
                anchorHorizontalPosition = anchorHorizontalPosition + chart.Legend.Left
            ElseIf categoryAxis IsNot Nothing Then
                anchorHorizontalPosition = anchorHorizontalPosition + categoryAxis.Left
            End If

            For i As Integer = 0 To Math.Min(length, options.ShapesToAlign.Count) - 1
                Dim shapeToAlign As PowerPoint.Shape = options.ShapesToAlign(i)

                Dim centeredTopArea = horizontalCenterLine - shapeToAlign.Height / 2
                Dim distanceFromStart = ((i + 0.5) * eachSlideHeight)
                ' Example: with bands of 50, shape 0 is centred 25 points above the bottom line
                ' and shape 1 at 75.
                shapeToAlign.Top = CSng(If(categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder, centeredTopArea + distanceFromStart, centeredTopArea - distanceFromStart))
                ' The shape's right edge ends ConvertedSpacing points to the left of the anchor.
                shapeToAlign.Left = CSng(anchorHorizontalPosition - shapeToAlign.Width - options.ConvertedSpacing)
            Next
        End Sub
    End Class
End Namespace
