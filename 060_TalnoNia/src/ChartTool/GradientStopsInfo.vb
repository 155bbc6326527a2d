' Holds a gradient's stop count and the list of its stops.
Option Strict On
Option Explicit On


Namespace ChartTool
    Partial Public Class GradientStopsInfo
        Public ReadOnly Count As Integer
        Public Stops As List(Of GradientStopInfo)
    End Class
End Namespace
