/*
 * Describes a chart legend in JSON: overall flags, position and font, plus a list of per-entry
 * font settings, each keyed by its index.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public class ChartLegendEntryInfo
    {
        /// <summary>
        /// Not nullable, so an entry whose JSON omits the index gets 0.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; set; }

        [JsonProperty("font")]
        public ChartFontInfo Font { get; set; }

    }

    public class ChartLegendInfo
    {
        [JsonProperty("hasLegend")]
        public bool? HasLegend { get; set; }

        /// <summary>
        /// Serialized as the XlLegendPosition member name through StringEnumConverter.
        /// </summary>
        [JsonProperty("position")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlLegendPosition? Position { get; set; }
        
        [JsonProperty("includeInLayout")]
        public bool? IncludeInLayout { get; set; }

        [JsonProperty("font")]
        public ChartFontInfo Font { get; set; }

        [JsonProperty("legendEntries")]
        public List<ChartLegendEntryInfo> LegendEntries { get; set; }
    }
}
