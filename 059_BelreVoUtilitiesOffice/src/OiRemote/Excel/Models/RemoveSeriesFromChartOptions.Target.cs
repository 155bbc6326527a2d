namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The options for removing series to an excel chart.
    /// </summary>
    public partial class RemoveSeriesFromChartOptions
    {
        /// <summary>
        /// (OPTIONAL) The options for specifying the chart to remove the series from.
        /// Defaults to the active chart selection. If there is no active chart
        /// selection, the active worksheet will be used to find the chart.
        /// </summary>
        public ChartTargetOptions Target { get; set; }

        /// <summary>
        /// The name of the series belonging to the specified chart to remove.
        /// Not case sensitive.
        /// </summary>
        public string SeriesName { get; set; }
    }
}
