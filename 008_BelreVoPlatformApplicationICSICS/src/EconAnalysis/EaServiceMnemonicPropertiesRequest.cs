using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    /// OptIn has no effect on the body, because SerializeRequest writes only the Fql list.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceMnemonicPropertiesRequest : EaServiceRequest {
        private const string _RESTFUL_ENDPOINT = "mnemonicProperties";

        /// <summary>
        /// Publicly settable. If it is set to null, AddFqlItem throws NullReferenceException.
        /// </summary>
        public List<FqlObject> Fql { get; set; } = new List<FqlObject>();

        /// <summary>
        /// Appends one entry per call; duplicates are kept and sent.
        /// </summary>
        public void AddFqlItem(string fql, string freq) {
            Fql.Add(new FqlObject(fql, freq));
        }

        /// <summary>
        ///     Serializes the request into a JSON string.
        /// </summary>
        /// <returns> The JSON string of the request. </returns>
        public override string SerializeRequest() {
            // The body is the list alone; the endpoint and HTTP method are not included.
            return JsonConvert.SerializeObject(Fql);
        }

        /// <summary>
        ///     Creates a new request object for a POST request
        /// </summary>
        /// <returns>EaServiceMnemonicPropertiesRequest object</returns>
        public static EaServiceMnemonicPropertiesRequest CreatePostRequest() {
            return new EaServiceMnemonicPropertiesRequest(BelreVo.Interop.DataService.HttpMethod_t.kHttpMethodPost, _RESTFUL_ENDPOINT);
        }

        /// <summary>
        ///     Explicitly defines a MnemonicPropertiesRequest object.
        /// </summary>
        /// <param name="httpMethod"> The http method eg: POST, GET, PUT </param>
        /// <param name="restfulEndPoint"> </param>
        private EaServiceMnemonicPropertiesRequest(BelreVo.Interop.DataService.HttpMethod_t httpMethod, string restfulEndPoint) {
            HttpMethod = httpMethod;
            RestfulEndPoint = restfulEndPoint;
        }

        /// <summary>
        ///     The FQL Objects that are necessary to be serialized
        ///     to json object by JSON Converter
        /// </summary>
        public class FqlObject {
            [JsonProperty("fql")]
            private string _fql;

            [JsonProperty("frequency")]
            private string _frequency;

            public string Fql => _fql;

            public string Frequency => _frequency;

            public FqlObject(string fql, string freq) {
                _fql = fql;
                _frequency = freq;
            }
        }
    }
}
