' Copies one gradient stop's position, transparency and color into a read-only snapshot. The color
' is wrapped in a ColorFormatInfo.
Imports Microsoft.Office.Core

Namespace ChartTool

Partial Public Class GradientStopInfo
    Public ReadOnly Position As Single
    Public ReadOnly Transparency As Single
    Public ReadOnly Color As ColorFormatInfo

    Public Sub New(ByVal vStop As GradientStop)
        Me.Position = vStop.Position
        Me.Transparency = vStop.Transparency
        Me.Color = New ColorFormatInfo(vStop.Color)
    End Sub

End Class

End Namespace
