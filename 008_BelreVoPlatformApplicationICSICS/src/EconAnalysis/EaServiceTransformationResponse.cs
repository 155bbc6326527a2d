/*
 * The JSON key label fills Description; only fql and label are mapped.
 */
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceTransformationResponse {
        [JsonProperty("fql")]
        public string Fql { get; set; }

        [JsonProperty("label")]
        public string Description { get; set; }
    }
}
