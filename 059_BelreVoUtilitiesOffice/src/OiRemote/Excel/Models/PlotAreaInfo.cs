/*
 * Describes the plot area in JSON: fill and border line from the shared models, plus the nullable
 * inside position and size.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class PlotAreaInfo
    {
        [JsonProperty("fill")]
        public ChartFillInfo Fill { get; set; }

        [JsonProperty("line")]
        public ChartLineInfo Line { get; set; }

        /// <summary>
        /// The four inside values are doubles, and each is null when it is absent, independent of
        /// the other three.
        /// </summary>
        [JsonProperty("insideLeft")]
        public double? InsideLeft { get; set; }

        [JsonProperty("insideTop")]
        public double? InsideTop { get; set; }

        [JsonProperty("insideWidth")]
        public double? InsideWidth { get; set; }

        [JsonProperty("insideHeight")]
        public double? InsideHeight { get; set; }
    }
}
