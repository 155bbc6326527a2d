/*
 * Maps one recalculated series from JSON keys fql, label and seriesId; missing keys stay null.
 */
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceRecalculateSeriesResponse {
        [JsonProperty("fql")]
        public string Fql { get; set; }

        [JsonProperty("label")]
        public string Label { get; set; }

        [JsonProperty("seriesId")]
        public string SeriesId { get; set; }
    }
}
