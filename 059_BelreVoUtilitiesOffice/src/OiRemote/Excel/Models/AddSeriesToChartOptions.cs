using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the add_series_to_chart operation.
    /// </summary>
    public partial class AddSeriesToChartOptions : ChartTargetOptions
    {
        /// <summary>
        /// The series to add.
        /// </summary>
        [JsonProperty("series")]
        public ChartSeriesInfo Series { get; set; } = null!;
    }
}
