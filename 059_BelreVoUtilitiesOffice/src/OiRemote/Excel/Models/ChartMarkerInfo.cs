/*
 * Describes a series marker in JSON. It combines an XlMarkerStyle written by name, a nullable
 * size, and the shared fill and line models for the marker's interior and outline.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartMarkerInfo
    {
        [JsonProperty("style")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlMarkerStyle? Style { get; set; }

        [JsonProperty("size")]
        public int? Size { get; set; }

        [JsonProperty("fill")]
        public ChartFillInfo Fill { get; set; }

        [JsonProperty("line")]
        public ChartLineInfo Line { get; set; }
    }
}
