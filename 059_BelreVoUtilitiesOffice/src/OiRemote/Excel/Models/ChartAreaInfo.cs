/*
 * Describes chart-area formatting as a JSON model: fill, border line and font are nested objects,
 * and the two flags are nullable, so an unset value stays null rather than false.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartAreaInfo
    {
        [JsonProperty("fill")]
        public ChartFillInfo Fill { get; set; }

        [JsonProperty("line")]
        public ChartLineInfo Line { get; set; }

        [JsonProperty("font")]
        public ChartFontInfo Font { get; set; }

        [JsonProperty("roundedCorners")]
        public bool? RoundedCorners { get; set; }

        [JsonProperty("shadow")]
        public bool? Shadow { get; set; }
    }
}
