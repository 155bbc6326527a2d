/*
 * Describes a chart line or border as JSON: visibility, colour string, weight and dash style, all
 * nullable. The dash style is the Office MsoLineDashStyle enum, written by member name.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using System.Windows.Media;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartLineInfo
    {
        [JsonProperty("isVisible")]
        public bool? IsVisible { get; set; }

        [JsonProperty("colorRgb")]
        public string ColorRgb { get; set; }

        [JsonProperty("weight")]
        public float? Weight { get; set; }

        [JsonProperty("dashStyle")]
        [JsonConverter(typeof(StringEnumConverter))]
        public MsoLineDashStyle? DashStyle { get; set; }
    }
}
