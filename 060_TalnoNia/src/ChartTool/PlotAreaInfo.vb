' Holds a plot area's fill and outline in ReadOnly fields.
Option Strict On
Option Explicit On


Namespace ChartTool
    Partial Public Class PlotAreaInfo
        Public ReadOnly Fill As FillInfo
        Public ReadOnly Line As LineInfo
    End Class
End Namespace
