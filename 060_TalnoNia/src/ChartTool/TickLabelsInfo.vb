' Holds the tick-label offset, the number format, whether that format is linked to the source
' data, and the font.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Core

Namespace ChartTool
    Partial Public Class TickLabelsInfo
        Public ReadOnly Offset As Integer
        Public ReadOnly NumberFormat As String
        Public ReadOnly NumberFormatLinked As Boolean
        Public ReadOnly Font As FontInfo

    End Class
End Namespace
