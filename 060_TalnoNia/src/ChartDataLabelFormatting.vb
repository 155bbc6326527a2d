Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities

''' <summary>
''' Preserves source chart's data label formatting
''' </summary>
Partial Public Class ChartDataLabelFormatting
    ''' <summary>
    ''' Nullable so ApplyFormatting can tell whether the constructor recorded visibility. No value
    ''' means nothing was captured, and applying is refused.
    ''' </summary>
    Dim _areSourceChartDataLabelsVisible As Boolean?
    Dim _chartDataLabelPosition As Excel.XlDataLabelPosition?
    Dim _chartDataLabelShowCategoryName As Boolean?
    Dim _chartDataLabelShowValue As Boolean?

    ''' <summary>
    ''' Save source chart's datalabel formatting
    ''' </summary>
    ''' <param name="chart"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal chart As Excel.Chart)
        Try
            If chart Is Nothing Then
                Throw New ArgumentNullException(NameOf(chart))
            End If
            ' SeriesCollection is 1-based and only the first series is read, so data labels on
            ' other series are neither saved nor restored.
            Dim firstSeries As Excel.Series = CType(CType(chart, Excel._Chart).SeriesCollection(1), Excel.Series)
            If firstSeries Is Nothing Then
                Throw New InvalidOperationException("Chart does not contain at least one series of data so there's no formatting to preserve")
            End If

            _areSourceChartDataLabelsVisible = firstSeries.HasDataLabels
            'Save data labels' format if they are visible
            If _areSourceChartDataLabelsVisible.Value Then
                Dim dataLabels = firstSeries.DataLabels()
                SaveVisibleDataLabelFormatting(dataLabels)
            End If
        Catch ex As Exception
            ' The error is logged and then rethrown unchanged, so callers still receive the
            ' original exception.
            Logger.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Formats data label formatting on chartToFormat based on values saved from the constructor
    ''' </summary>
    ''' <param name="chartToFormat">a chart with the same dataInfo as the chart passed into the constructor</param>
    ''' <remarks></remarks>
    Public Sub ApplyFormatting(ByVal chartToFormat As Excel.Chart)
        Try
            If chartToFormat Is Nothing Then
                Throw New ArgumentNullException(NameOf(chartToFormat))
            End If
            ' Guards against an instance whose capture never completed.
            If Not _areSourceChartDataLabelsVisible.HasValue Then
                Throw New InvalidOperationException("Failed to determine if source chart datalabels are visible, couldn't apply formatting")
            End If
            Dim firstSeries As Excel.Series = CType(CType(chartToFormat, Excel._Chart).SeriesCollection(1), Excel.Series)
            If firstSeries Is Nothing Then
                Throw New InvalidOperationException("chartToFormat does not contain at least one series of data; failed to apply formatting")
            End If
            If _areSourceChartDataLabelsVisible.Value Then
                ' HasDataLabels is set to True before DataLabels() is read, since the target chart
                ' may have no labels yet.
                firstSeries.HasDataLabels = True
                Dim dataLabels = firstSeries.DataLabels()
                ApplyVisibleDataLabelFormatting(dataLabels)
            Else
                ' The source had no visible labels, so the target's labels are hidden and no saved
                ' format is applied.
                firstSeries.HasDataLabels = False
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Keeps where the labels sit and whether they show the category name and the value.
    ''' </summary>
    Private Sub SaveVisibleDataLabelFormatting(ByVal dataLabels As Object)
        _chartDataLabelPosition = CType(dataLabels.Position, Excel.XlDataLabelPosition)
        _chartDataLabelShowCategoryName = CBool(dataLabels.ShowCategoryName)
        _chartDataLabelShowValue = CBool(dataLabels.ShowValue)
    End Sub

    Private Sub ApplyVisibleDataLabelFormatting(ByVal dataLabels As Object)
        If _chartDataLabelShowCategoryName.HasValue Then dataLabels.ShowCategoryName = _chartDataLabelShowCategoryName.Value
        If _chartDataLabelShowValue.HasValue Then dataLabels.ShowValue = _chartDataLabelShowValue.Value
        If _chartDataLabelPosition.HasValue Then dataLabels.Position = _chartDataLabelPosition.Value
    End Sub

End Class
