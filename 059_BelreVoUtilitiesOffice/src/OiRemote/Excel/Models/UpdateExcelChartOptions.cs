using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the update_excel_chart operation.
    /// </summary>
    public partial class UpdateExcelChartOptions : ChartTargetOptions
    {
        /// <summary>
        /// The chart configuration to apply.
        /// </summary>
        [JsonProperty("chartInfo")]
        public ChartInfo ChartInfo { get; set; } = null!;
    }
}
