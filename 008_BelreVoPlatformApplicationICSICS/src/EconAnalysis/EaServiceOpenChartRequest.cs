using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    ///     Request object for the OpenChart requests to the EAS
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceOpenChartRequest : EaServiceRequest {
        // Define the relative RESTful url
        private const string _RESTFUL_ENDPOINT = "chart";

        /// <summary>
        ///     The name of the SLCHART or chart syvarel to open in Charts
        /// </summary>
        [JsonProperty("chartName")]
        public string Chart { get; set; }

        /// <summary>
        ///     Indicates whether to keep chart name encoded before serializing
        /// </summary>
        [JsonProperty("encodeSyvarelUri")]
        public bool EncodeSyvarelUri => true;

        /// <summary>
        ///     Creates a request object to represent an POST REST request.
        /// </summary>
        /// <returns>ServiceOpenChartRequest object</returns>
        public static EaServiceOpenChartRequest CreatePostRequest() {
            // Chart is not set here. If it stays unset when serialized, "chartName" is sent as
            // null.
            return new EaServiceOpenChartRequest(BelreVo.Interop.DataService.HttpMethod_t.kHttpMethodPost, _RESTFUL_ENDPOINT);
        }

        /// <summary>
        ///     Explicitly defines a OpenChartRequest object.
        /// </summary>
        /// <param name="httpMethod"> The http method eg: POST, GET, PUT </param>
        /// <param name="restfulEndPoint"> </param>
        private EaServiceOpenChartRequest(BelreVo.Interop.DataService.HttpMethod_t httpMethod, string restfulEndPoint) {
            HttpMethod = httpMethod;
            RestfulEndPoint = restfulEndPoint;
        }

        /// <summary>
        ///     Serializes the request into a JSON string.
        /// </summary>
        /// <returns> The JSON string of the request. </returns>
        public override string SerializeRequest() {
            // Serializes this. OptIn keeps only chartName and encodeSyvarelUri, so HttpMethod and
            // RestfulEndPoint never enter the body.
            return JsonConvert.SerializeObject(this);
        }
    }
}
