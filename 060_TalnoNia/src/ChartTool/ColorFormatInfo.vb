' Holds one color as a single RGB Integer in a ReadOnly field.
Option Strict On
Option Explicit On

Imports MSO = Microsoft.Office.Core

Namespace ChartTool
    Partial Public Class ColorFormatInfo
        Public ReadOnly RGB As Integer
    End Class
End Namespace
