using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the update_series_in_chart operation.
    /// </summary>
    public partial class UpdateSeriesInChartOptions : ChartTargetOptions
    {
        /// <summary>
        /// Zero-based index of the series to update.
        /// </summary>
        [JsonProperty("seriesIndex")]
        public int SeriesIndex { get; set; }

        /// <summary>
        /// Series data with properties to update. Only specified properties will be changed (partial update).
        /// </summary>
        [JsonProperty("series")]
        public ChartSeriesInfo Series { get; set; } = null!;
    }
}
