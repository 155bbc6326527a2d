' Holds a chart title's fill, font and outline in ReadOnly fields.
Option Strict On
Option Explicit On


Namespace ChartTool
    Partial Public Class ChartTitleInfo
        Public ReadOnly Fill As FillInfo
        Public ReadOnly Font As FontInfo
        Public ReadOnly Line As LineInfo
    End Class
End Namespace
