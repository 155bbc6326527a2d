using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the remove_series_from_chart operation.
    /// </summary>
    public partial class RemoveSeriesFromChartOptions : ChartTargetOptions
    {
        /// <summary>
        /// Zero-based index of the series to remove.
        /// </summary>
        [JsonProperty("seriesIndex")]
        public int SeriesIndex { get; set; }
    }
}
