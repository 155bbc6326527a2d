/*
 * Holds a fill setting as JSON: a nullable visibility flag and a colour kept as a string, with no
 * format check in this model.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartFillInfo
    {
        [JsonProperty("isVisible")]
        public bool? IsVisible { get; set; }
        
        [JsonProperty("colorRgb")]
        public string ColorRgb { get; set; }
    }
}
