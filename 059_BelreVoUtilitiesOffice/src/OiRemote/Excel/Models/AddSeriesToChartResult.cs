using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of the add_series_to_chart operation.
    /// </summary>
    public class AddSeriesToChartResult : ChartOperationResult
    {
        /// <summary>
        /// Index of the newly added series.
        /// </summary>
        [JsonProperty("seriesIndex")]
        public int SeriesIndex { get; set; }
    }
}
