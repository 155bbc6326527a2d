' Holds a read-only snapshot of a source chart: areas, title, legend, chart type and up to four
' axes. The snapshot is later pasted onto other charts. Three public fields are not read-only.
' ChartTool.RunTask resets them before each paste run, and the paste steps use them.
Imports Microsoft.Office.Interop

Namespace ChartTool

Partial Public Class ChartInfo
    Public ReadOnly ChartArea As ChartAreaInfo
    Public ReadOnly ChartTitle As ChartTitleInfo
    Public ReadOnly PlotArea As PlotAreaInfo
    Public ReadOnly Legend As LegendInfo
    Public ReadOnly ChartType As Excel.XlChartType
    Public ReadOnly AxisCategoryPrimary As AxisInfo
    Public ReadOnly AxisCategorySecondary As AxisInfo
    Public ReadOnly AxisValuePrimary As AxisInfo
    Public ReadOnly AxisValueSecondary As AxisInfo
    ''' <summary>
    ''' RunTask sets these three fields before each run: the chart count, a fresh result context,
    ''' and the selection to restore afterwards.
    ''' </summary>
    Public NumberOfCharts As Integer
    Public ChartResult As OperationContext
    Public OriginalSelection As Object

    Public Function HasLegend() As Boolean
        Return Not Legend Is Nothing
    End Function

    Public Function HasTitle() As Boolean
        Return Not ChartTitle Is Nothing
    End Function

    ''' <summary>
    ''' Maps the type and group pair to one of the four axis fields. For example, xlValue with
    ''' xlSecondary is True only when AxisValueSecondary is set. Any other pair gives False.
    ''' </summary>
    Public Function HasAxis(ByVal xlType As Excel.XlAxisType, ByVal xlGroup As Excel.XlAxisGroup) As Boolean
        HasAxis = False
        If xlType = Excel.XlAxisType.xlCategory And xlGroup = Excel.XlAxisGroup.xlPrimary And Not Me.AxisCategoryPrimary Is Nothing Then
            HasAxis = True
        ElseIf xlType = Excel.XlAxisType.xlCategory And xlGroup = Excel.XlAxisGroup.xlSecondary And Not Me.AxisCategorySecondary Is Nothing Then
            HasAxis = True
        ElseIf xlType = Excel.XlAxisType.xlValue And xlGroup = Excel.XlAxisGroup.xlPrimary And Not Me.AxisValuePrimary Is Nothing Then
            HasAxis = True
        ElseIf xlType = Excel.XlAxisType.xlValue And xlGroup = Excel.XlAxisGroup.xlSecondary And Not Me.AxisValueSecondary Is Nothing Then
            HasAxis = True
        End If
    End Function

End Class

End Namespace
