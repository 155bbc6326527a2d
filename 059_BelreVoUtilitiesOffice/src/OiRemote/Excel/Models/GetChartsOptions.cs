using BelreVo.Utilities.Office.OiRemote.Charting;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the get_charts operation.
    /// </summary>
    public partial class GetChartsOptions : ChartTargetOptions
    {
        /// <summary>
        /// Filter charts by type. If null, returns all charts.
        /// </summary>
        [JsonProperty("type")]
        public ChartObjectType? Type { get; set; }

        /// <summary>
        /// Level of detail to include.
        /// </summary>
        [JsonProperty("detail")]
        public ChartDetailLevel Detail { get; set; }
    }
}
