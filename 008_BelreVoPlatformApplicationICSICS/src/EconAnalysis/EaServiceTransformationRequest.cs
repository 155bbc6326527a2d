using System.Collections.Generic;
using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    ///     Request object used to represent a request to transform a FQL/Alpha FQL.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceTransformationRequest : EaServiceRequest {
        /// <summary>
        /// Assigned only in the constructor, so each request carries exactly one transformation.
        /// </summary>
        private TransformationObject _transformation;

        /// <summary>
        ///     Serializes the request into a JSON string.
        /// </summary>
        /// <returns> The JSON string of the request. </returns>
        public override string SerializeRequest() {
            // The body is a single JSON object, not an array as in the other EAS requests.
            return JsonConvert.SerializeObject(_transformation);
        }

        /// <summary>
        /// No JsonObject attribute; the get-only properties are still written under their
        /// JsonProperty names.
        /// </summary>
        public class TransformationObject {            
            [JsonProperty("id")]
            public string Id { get; }

            [JsonProperty("fql")]
            public string Fql { get; }

            [JsonProperty("rhsFql")]
            public string RhsFql { get; }

            [JsonProperty("freq")]
            public string Freq { get; }

            /// <summary>
            /// Null when the caller omits it. With the default NullValueHandling it is then sent as
            /// "transformParams": null.
            /// </summary>
            [JsonProperty("transformParams")]
            public IDictionary<string, string> TransformParams { get; }

            public TransformationObject(string fql, string freq, string id, IDictionary<string, string> transformParams, string rhsFql) {
                // fql, freq and id are required; transformParams and rhsFql may be null.
                Contract.Requires(fql != null);
                Contract.Requires(freq != null);
                Contract.Requires(id != null);

                Fql = fql;
                Freq = freq;
                Id = id;
                TransformParams = transformParams;
                RhsFql = rhsFql;
            }
        }
        /// <summary>
        ///     Creates a new request object for a POST request
        /// </summary>
        /// <returns>ServiceTransformationRequest object</returns>
        public static EaServiceTransformationRequest CreatePostRequest(string endPoint, string fql, string freq, string id,
            IDictionary<string, string> transformParams = null, string rhsFql = null) {
            // The endpoint comes from the caller, unlike the other requests, which use a fixed
            // constant.
            return new EaServiceTransformationRequest(HttpMethod_t.kHttpMethodPost, endPoint, fql, freq, id, transformParams,
                rhsFql);
        }

        /// <summary>
        ///     Explicitly defines a TransformationRequest object.
        /// </summary>
        /// <param name="httpMethod"> The http method eg: POST, GET, PUT etc. </param>
        /// <param name="endPoint"> </param>
        /// <param name="fql"> Fql to be transformed </param>
        /// <param name="freq"> Frequency of input fql to use for the transformation </param>
        /// <param name="id"> Transformation consistency is based on an id(GUID) </param>
        /// <param name="transformParams"> Parameters to be sent for the transformation </param>
        /// <param name="rhsFql"> Second option input that's used in some transformations like SLFunC for instance </param>
        private EaServiceTransformationRequest(BelreVo.Interop.DataService.HttpMethod_t httpMethod, string endPoint, string fql, string freq,
            string id, IDictionary<string, string> transformParams, string rhsFql) {
            HttpMethod = httpMethod;
            RestfulEndPoint = endPoint;
            // The dictionary is stored by reference, so caller changes made before serialization
            // appear in the body.
            _transformation = new TransformationObject(fql, freq, id, transformParams, rhsFql);
        }
    }
}
