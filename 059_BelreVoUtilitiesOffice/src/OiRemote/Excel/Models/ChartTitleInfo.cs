/*
 * Describes a chart title in JSON: whether it is shown, its text, its layout flag, its position
 * and its font. The XlChartElementPosition value is written by member name.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartTitleInfo
    {
        [JsonProperty("hasTitle")]
        public bool? HasTitle { get; set; }

        [JsonProperty("text")]
        public string Text { get; set; }

        [JsonProperty("includeInLayout")]
        public bool? IncludeInLayout { get; set; }

        [JsonProperty("position")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlChartElementPosition? Position { get; set; }

        [JsonProperty("font")]
        public ChartFontInfo Font { get; set; }
    }
}
