using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>
    /// An enumerable that contains the different types of chart detail levels
    /// that the chart json utils can generate.
    /// </summary>
    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    public enum ChartDetailLevel
    {
        /// <summary>
        /// Minimal information is generated.
        /// </summary>
        Summary,

        /// <summary>
        /// Full detail generates a lot of information. Only use
        /// if the entire chart json is absolutely needed.
        /// </summary>
        Full,
    }
}
