/*
 * Models font settings used by the area, data label, legend and title models. Every field is
 * nullable, so JSON that omits a property leaves it null, and that can be told apart from an
 * explicit false or zero.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartFontInfo
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("size")]
        public double? Size { get; set; }
        
        [JsonProperty("bold")]
        public bool? Bold { get; set; }
        
        [JsonProperty("italic")]
        public bool? Italic { get; set; }
        
        [JsonProperty("underline")]
        public bool? Underline { get; set; }

        [JsonProperty("colorRgb")]
        public string ColorRgb { get; set; }
    }
}
