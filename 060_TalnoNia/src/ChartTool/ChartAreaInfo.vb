' Holds a chart area's height, width, rounded-corner flag, fill and outline in ReadOnly fields.
Option Strict On
Option Explicit On


Namespace ChartTool
    Partial Public Class ChartAreaInfo
        Public ReadOnly Height As Double
        Public ReadOnly Width As Double
        Public ReadOnly RoundedCorners As Boolean
        Public ReadOnly Fill As FillInfo
        Public ReadOnly Line As LineInfo
    End Class
End Namespace
