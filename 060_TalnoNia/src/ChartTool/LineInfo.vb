' Holds a line's formatting: weight, style, dash style, transparency, visibility, color, an
' Integer LineStyle, and the length, width and style of the arrowheads at each end.
Option Strict On
Option Explicit On

Imports MSO = Microsoft.Office.Core

Namespace ChartTool
    Partial Public Class LineInfo
        Public ReadOnly Weight As Single
        Public ReadOnly Style As MSO.MsoLineStyle
        Public ReadOnly DashStyle As MSO.MsoLineDashStyle
        'Set of types removed from MSO to be able to work w/multiple applications
        Public ReadOnly Transparency As Single
        ''' <summary>
        ''' Typed MsoTriState rather than Boolean, so a mixed state can be held as well as true and
        ''' false.
        ''' </summary>
        Public ReadOnly Visible As MSO.MsoTriState
        Public ReadOnly ForeColor As ColorFormatInfo
        '----
        Public ReadOnly LineStyle As Integer
        Public ReadOnly BeginArrowheadLength As MSO.MsoArrowheadLength
        Public ReadOnly BeginArrowheadWidth As MSO.MsoArrowheadWidth
        Public ReadOnly BeginArrowheadStyle As MSO.MsoArrowheadStyle
        Public ReadOnly EndArrowheadLength As MSO.MsoArrowheadLength
        Public ReadOnly EndArrowheadWidth As MSO.MsoArrowheadWidth
        Public ReadOnly EndArrowheadStyle As MSO.MsoArrowheadStyle
    End Class
End Namespace
