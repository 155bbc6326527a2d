' Writes an Excel chart's source into a link object passed ByRef, so an implementation may replace
' that object.
Imports Microsoft.Office.Interop.Excel

Imports DMVBLibB


Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
Public Interface IXLChartSourceLinkWriter

    Sub Write(chart As Chart, ByRef sourceLink As iSrcLM)

End Interface
End Namespace
