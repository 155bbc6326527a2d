/*
 * Describes formatting for a single chart point, picked by its index, with fill, line, explosion
 * and a data label built from ChartDataLabelsInfo.
 */
using Microsoft.Office.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Windows;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartPointInfo
    {
        /// <summary>
        /// Not nullable, so a missing index in the JSON reads as 0.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; set; }

        [JsonProperty("fill")]
        public ChartFillInfo Fill { get; set; }

        [JsonProperty("line")]
        public ChartLineInfo Line { get; set; }

        [JsonProperty("explosion")]
        public int? Explosion { get; set; }

        [JsonProperty("hasDataLabel")]
        public bool? HasDataLabel { get; set; }

        [JsonProperty("dataLabel")]
        public ChartDataLabelsInfo DataLabel { get; set; }
    }
}
