' Measures an Excel column chart and stores its alignment geometry for the column-picture aligner.
' The anchor below the bottom legend or category axis is stored as a fraction of the chart
' object's height, and one centre per category is stored as a fraction of its width.
Imports Microsoft.Office.Interop
Imports DMVBLibB

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class XLColumnChartSourceLinkWriter
        Implements IXLChartSourceLinkWriter

        Public Sub Write(chart As Excel.Chart, ByRef sourceLink As iSrcLM) Implements IXLChartSourceLinkWriter.Write
            Dim length = FindLengthOfXLSeriesXValues(chart)
            Dim eachSlideWidth = chart.PlotArea.InsideWidth / length
            Dim categoryAxis = CType(chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis)

            Dim anchorVerticalPosition As Double = 0
            If chart.HasLegend AndAlso chart.Legend.Position = Excel.XlLegendPosition.xlLegendPositionBottom Then
                ' Since this starts from 0, the result is the legend's bottom edge within the
                ' chart.
                anchorVerticalPosition = anchorVerticalPosition + chart.Legend.Top + chart.Legend.Height
            ElseIf categoryAxis IsNot Nothing Then
                anchorVerticalPosition = anchorVerticalPosition + categoryAxis.Top + categoryAxis.Height
            Else
                'Do nothing, anchorVerticalPosition defaults to 0.
            End If

            Dim chartObject As Excel.ChartObject = CType(chart.Parent, Excel.ChartObject)
            Dim verticalCenterLine As Double = chart.PlotArea.InsideLeft + (chartObject.Width - chart.ChartArea.Width) / 2
            ' Reversed plot order moves the start to the plot's right edge, and centres are then
            ' counted leftward.
            If categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder Then verticalCenterLine += chart.PlotArea.InsideWidth

            sourceLink.ChartAlignFixedStartRate = CType(anchorVerticalPosition / chartObject.Height, Single)
            sourceLink.ChartAlignPositionRates = New List(Of Single)(length)

            For i As Integer = 0 To length - 1
                Dim distanceFromStart = ((i + 0.5) * eachSlideWidth)
                Dim distanceToCenterLine As Double = If(categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder, verticalCenterLine - distanceFromStart, verticalCenterLine + distanceFromStart)
                ' Example: 3 categories over an inside width of 300 give bands of 100, and a
                ' centre that lands 200 points across a chart object 400 points wide is stored as
                ' 0.5.
                sourceLink.ChartAlignPositionRates.Add(CType(distanceToCenterLine / chartObject.Width, Single))
            Next
        End Sub
    End Class
End Namespace
