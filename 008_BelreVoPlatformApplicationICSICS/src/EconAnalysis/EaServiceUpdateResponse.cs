/*
 * Maps one translated series from JSON. If userChangedLabel is absent, it stays false; if fql,
 * label or seriesId is absent, it stays null.
 */
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceUpdateResponse {
        [JsonProperty("fql")]
        public string Fql { get; set; }

        [JsonProperty("label")]
        public string Label { get; set; }

        [JsonProperty("seriesId")]
        public string SeriesId { get; set; }

        [JsonProperty("userChangedLabel")]
        public bool UserChangedLabel { get; set; }
    }
}
