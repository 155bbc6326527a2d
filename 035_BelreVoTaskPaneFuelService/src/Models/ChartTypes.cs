namespace BelreVo.TaskPane.FuelService.Models
{
    /// <summary>
    /// Axis a chart data column is assigned to.
    /// </summary>
    public enum ChartDataAxis
    {
        XAxisType,
        YAxisType
    }

    /// <summary>
    /// Data type of a chart data column.
    /// </summary>
    public enum ChartDataColumnType
    {
        FloatType,
        StringType,
        DateType
    }
}
