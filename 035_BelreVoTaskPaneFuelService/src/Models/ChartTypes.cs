namespace BelreVo.TaskPane.FuelService.Models
{
    /// <summary>
    /// Axis a chart data column is assigned to.
    /// </summary>
    public enum ChartDataAxis
    {
        XAxisType,
        YAxisType,
        // The axis the user's formulas of the chart refer to, and the detail pane's names.
        ReferenceAxis,
        X = XAxisType,
        Y = YAxisType
    }

    /// <summary>
    /// Data type of a chart data column.
    /// </summary>
    public enum ChartDataColumnType
    {
        FloatType,
        StringType,
        DateType,
        // The detail pane's names: the axis (date) column and a value column.
        Axis = DateType,
        Y = FloatType
    }
}
