' Measures an Excel bar chart and stores its alignment geometry as fractions of the chart object's
' size, so the bar-picture aligner can reproduce it on a picture of any size.
Imports Microsoft.Office.Interop
Imports DMVBLibB

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class XLBarChartSourceLinkWriter
        Implements IXLChartSourceLinkWriter

        Public Sub Write(chart As Excel.Chart, ByRef sourceLink As iSrcLM) Implements IXLChartSourceLinkWriter.Write
            Dim length = FindLengthOfXLSeriesXValues(chart)
            Dim eachSlideHeight = chart.PlotArea.InsideHeight / length
            Dim categoryAxis = CType(chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis)

            ' Measured relative to the chart itself, so no chart offset is added, unlike the live
            ' PowerPoint aligner.
            Dim anchorHorizontalPosition As Double = 0
            If chart.HasLegend AndAlso chart.Legend.Position = Excel.XlLegendPosition.xlLegendPositionLeft Then
                anchorHorizontalPosition = chart.Legend.Left
            ElseIf categoryAxis IsNot Nothing Then
                anchorHorizontalPosition = categoryAxis.Left
            Else
                'Do nothing, anchorHorizontalPosition defaults to 0.
            End If

            Dim chartObject As Excel.ChartObject = CType(chart.Parent, Excel.ChartObject)
            ' Adds half the height difference between the chart object and its chart area to the
            ' plot's inside top.
            Dim horizontalCenterLine As Double = chart.PlotArea.InsideTop + (chartObject.Height - chart.ChartArea.Height) / 2
            If categoryAxis Is Nothing OrElse Not categoryAxis.ReversePlotOrder Then horizontalCenterLine += chart.PlotArea.InsideHeight

            sourceLink.ChartAlignFixedStartRate = CType(anchorHorizontalPosition / chartObject.Width, Single)
            ' Replaces any earlier rates, with the category count as the list's capacity.
            sourceLink.ChartAlignPositionRates = New List(Of Single)(length)

            For i As Integer = 0 To length - 1
                Dim distanceFromStart = ((i + 0.5) * eachSlideHeight)
                Dim distanceToCenterLine As Double = If(categoryAxis IsNot Nothing AndAlso categoryAxis.ReversePlotOrder, horizontalCenterLine + distanceFromStart, horizontalCenterLine - distanceFromStart)
                ' Example: a centre 150 points down a chart object 300 points high is stored as
                ' 0.5.
                sourceLink.ChartAlignPositionRates.Add(CType(distanceToCenterLine / chartObject.Height, Single))
            Next
        End Sub
    End Class
End Namespace
