' Holds a chart legend's fill, font and outline in ReadOnly fields.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Core

Namespace ChartTool
    Partial Public Class LegendInfo
        Public ReadOnly Fill As FillInfo
        Public ReadOnly Font As FontInfo
        Public ReadOnly Line As LineInfo
    End Class
End Namespace
