using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The options for updating series on an excel chart.
    /// </summary>
    public partial class UpdateSeriesInChartOptions
    {
        /// <summary>
        /// (OPTIONAL) The options for specifying the chart in which to update series for.
        /// Defaults to the active chart selection. If there is no active chart
        /// selection, the active worksheet will be used to find the chart.
        /// </summary>
        public ChartTargetOptions Target { get; set; }

        /// <summary>
        /// An enumerable of the series that should be updated in every chart.
        /// Not case sensitive. Pass in null to update every series in the active chart.
        /// </summary>
        public IEnumerable<ChartSeriesInfo> SeriesOptions { get; set; }
    }
}
