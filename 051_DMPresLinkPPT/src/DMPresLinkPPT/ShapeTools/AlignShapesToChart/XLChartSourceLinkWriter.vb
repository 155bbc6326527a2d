' Writes chart alignment data for an Excel chart into a source landmark. It records the chart
' type, then hands the chart to a column or bar writer chosen from the controller's lists of
' supported types.
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports DMVBLibB
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Module XLChartSourceLinkWriter
        Public Sub WriteXLChartSourceLink(chart As Excel.Chart, ByRef srcLM As iSrcLM)
            Try
                srcLM.ChartType = CInt(chart.ChartType)

                Dim sourceLinkWriter As IXLChartSourceLinkWriter = GetSourceLinkWriter(chart)
                If sourceLinkWriter IsNot Nothing Then
                    sourceLinkWriter.Write(chart, srcLM)
                End If
            Catch ex As Exception
                Logger.LogError($"Failed to {NameOf(WriteXLChartSourceLink)}", ex)
            End Try
        End Sub

        Friend Function GetSourceLinkWriter(chart As Excel.Chart) As IXLChartSourceLinkWriter
            Dim xlChartType As Core.XlChartType = CType(chart.ChartType, Core.XlChartType)
            If ShapesToChartAlignmentController.SupportedColumnCharts.Contains(xlChartType) Then
                Return New XLColumnChartSourceLinkWriter()
            ElseIf ShapesToChartAlignmentController.SupportedBarCharts.Contains(xlChartType) Then
                Return New XLBarChartSourceLinkWriter()
            End If
            Return Nothing
        End Function

        Public Function FindLengthOfXLSeriesXValues(chart As Excel.Chart) As Integer
            ' Excel collections are 1-based, so this is the first series; the length of its X
            ' values array is the category count.
            Return CType(CType(chart.SeriesCollection(1), Excel.Series).XValues, Array).Length
        End Function
    End Module
End Namespace
