using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    ///     Response object from the OpenChart requests to the EAS
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceOpenChartResponse {
        /// <summary>
        ///     The EAS service will populate the Link field in the ChartService response
        /// </summary>
        [JsonProperty("link")]
        public string Link { get; private set; }
    }
}
