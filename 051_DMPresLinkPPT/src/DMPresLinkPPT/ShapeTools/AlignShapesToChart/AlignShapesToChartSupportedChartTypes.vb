' Chart types that shape-to-chart alignment accepts: column charts and bar charts.
Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
Public Enum AlignShapesToChartSupportedChartTypes

    Column

    Bar

End Enum
End Namespace
