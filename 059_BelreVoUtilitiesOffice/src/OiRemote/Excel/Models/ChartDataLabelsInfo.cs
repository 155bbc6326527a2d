/*
 * Carries data-label settings for a chart in JSON form, reusing the shared line, fill and font
 * models for the border, fill and font. Every show flag is a nullable bool, so null stays distinct
 * from an explicit false.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartDataLabelsInfo
    {
        [JsonProperty("border")]
        public ChartLineInfo Border { get; set; }

        [JsonProperty("fill")]
        public ChartFillInfo Fill { get; set; }

        [JsonProperty("font")]
        public ChartFontInfo Font { get; set; }

        /// <summary>
        /// Kept as a raw string; nothing in this model checks that it is a valid Excel number
        /// format code.
        /// </summary>
        [JsonProperty("numberFormat")]
        public string NumberFormat { get; set; }

        /// <summary>
        /// StringEnumConverter writes the position as its XlDataLabelPosition member name rather
        /// than its number; a null position stays null.
        /// </summary>
        [JsonProperty("position")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlDataLabelPosition? Position { get; set; }

        [JsonProperty("separator")]
        public string Separator { get; set; }

        [JsonProperty("showBubbleSize")]
        public bool? ShowBubbleSize { get; set; }

        [JsonProperty("showCategoryName")]
        public bool? ShowCategoryName { get; set; }

        [JsonProperty("showLegendKey")]
        public bool? ShowLegendKey { get; set; }

        [JsonProperty("showPercentage")]
        public bool? ShowPercentage { get; set; }

        [JsonProperty("showSeriesName")]
        public bool? ShowSeriesName { get; set; }

        [JsonProperty("showValue")]
        public bool? ShowValue { get; set; }

        [JsonProperty("text")]
        public string Text { get; set; }
    }
}
