' Places shapes under a native PowerPoint column chart, one per category. Each shape is centred on
' its category's band and set below the bottom legend or the category axis.
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class ShapesToVerticalColumnChartAligner
        Implements IShapesToChartAligner

        Public Sub AlignBy(options As AlignShapesOptionsViewModel) Implements IShapesToChartAligner.AlignBy
            Dim chart As PowerPoint.Chart = options.ChartShape.Chart
            Dim length = ShapesToChartAlignmentController.FindLengthOfPPTSeriesXValues(chart)
            Dim eachSlideWidth = chart.PlotArea.InsideWidth / length
            Dim categoryAxis = CType(chart.Axes(PowerPoint.XlAxisType.xlCategory, PowerPoint.XlAxisGroup.xlPrimary), PowerPoint.Axis)

            ' The position is built up in slide coordinates: chart shape top, plus chart area top,
            ' plus the bottom of the legend or axis.
            Dim anchorVerticalPosition As Double = options.ChartShape.Top + chart.ChartArea.Top

            If chart.HasLegend AndAlso chart.Legend.Position = PowerPoint.XlLegendPosition.xlLegendPositionBottom Then
                anchorVerticalPosition = anchorVerticalPosition + chart.Legend.Top + chart.Legend.Height
            ElseIf categoryAxis IsNot Nothing Then
                anchorVerticalPosition = anchorVerticalPosition + categoryAxis.Top + categoryAxis.Height
            End If

            Dim verticalCenterLine As Double = options.ChartShape.Left + chart.ChartArea.Left + chart.PlotArea.InsideLeft
            ' Reversed plot order puts the first category at the right, so counting starts from
            ' the plot's right edge and goes leftward.
            If categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder Then verticalCenterLine += chart.PlotArea.InsideWidth

            For i As Integer = 0 To Math.Min(length, options.ShapesToAlign.Count) - 1
                Dim shapeToAlign As PowerPoint.Shape = options.ShapesToAlign(i)

                Dim centeredLeftArea = verticalCenterLine - shapeToAlign.Width / 2
                Dim distanceFromStart = ((i + 0.5) * eachSlideWidth)
                ' Every shape gets the same top, ConvertedSpacing points below the anchor.
                shapeToAlign.Top = CSng(anchorVerticalPosition + options.ConvertedSpacing)
                ' Example: an inside width of 300 with 3 categories gives bands of 100, so shape 1
                ' is centred 150 points from the starting edge.
                shapeToAlign.Left = CSng(If(categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder, centeredLeftArea - distanceFromStart, centeredLeftArea + distanceFromStart))
            Next
        End Sub
    End Class
End Namespace
