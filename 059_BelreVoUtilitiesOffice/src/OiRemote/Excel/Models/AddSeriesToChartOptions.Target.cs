namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The options for adding series to an excel chart.
    /// </summary>
    public partial class AddSeriesToChartOptions
    {
        /// <summary>
        /// (OPTIONAL) The options for specifying the chart to add the series to.
        /// Defaults to the active chart selection. If there is no active chart
        /// selection, the active worksheet will be used to find the chart.
        /// </summary>
        public ChartTargetOptions Target { get; set; }

        /// <summary>
        /// (OPTIONAL) The name of the series to add (cannot be duplicate).
        /// Defaults to name of the workbook the series from the point to add.
        /// Setting this option will update the title of the chart series.
        /// </summary>
        public string Name { get; set; }
    }
}
