/*
 * Builds the JSON body of a POST to the resampleSettings endpoint. Callers obtain an instance only
 * through CreatePostRequest, add one ChangeResampleObject per series with AddResampleItem, then
 * call SerializeRequest. That call emits a JSON array of those objects.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    public class EaServiceChangeResampleRequest : EaServiceRequest {
        private const string _RESTFUL_ENDPOINT = "resampleSettings";

        /// <summary>
        /// Items keep their insertion order and duplicates are kept; with no items added the body
        /// is "[]".
        /// </summary>
        private List<ChangeResampleObject> ResampleObjects { get; } = new List<ChangeResampleObject>();

        public void AddResampleItem(string fql, string conversion, string distribution, string naHandling, string frequency, string seriesId) {
            // Arguments are stored as given, without checks; a null argument is written as a JSON
            // null.
            ResampleObjects.Add(new ChangeResampleObject(fql, conversion, distribution, naHandling, frequency, seriesId));
        }

        /// <summary>
        ///     Serializes the request into a JSON string.
        /// </summary>
        /// <returns> The JSON string of the request. </returns>
        public override string SerializeRequest() {
            return JsonConvert.SerializeObject(ResampleObjects);
        }


        /// <summary>
        ///     Creates a request object to represent an POST rest request.
        /// </summary>
        /// <returns>EaServiceChangeResampleRequest object</returns>
        public static EaServiceChangeResampleRequest CreatePostRequest() {
            // Replaces the GET method set by the EaServiceRequest base constructor with POST.
            return new EaServiceChangeResampleRequest(BelreVo.Interop.DataService.HttpMethod_t.kHttpMethodPost, _RESTFUL_ENDPOINT);
        }

        /// <summary>
        ///     Explicitly defines a ChangeResampleRequest object.
        /// </summary>
        /// <param name="httpMethod"> The http method eg: POST, GET, PUT </param>
        /// <param name="restfulEndPoint"> </param>
        private EaServiceChangeResampleRequest(BelreVo.Interop.DataService.HttpMethod_t httpMethod, string restfulEndPoint) {
            HttpMethod = httpMethod;
            RestfulEndPoint = restfulEndPoint;
        }

        /// <summary>
        /// OptIn serializes only the private annotated fields, so the read-only properties below
        /// are not written a second time. AddResampleItem("F", "c", "d", "n", "Q", "7") yields
        /// {"fql":"F","conversion":"c","distribution":"d","naHandling":"n","freq":"Q","seriesId":"7"}.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        public class ChangeResampleObject {
            [JsonProperty("fql")]
            private string _fql;

            [JsonProperty("conversion")]
            private string _conversion;

            [JsonProperty("distribution")]
            private string _distribution;

            [JsonProperty("naHandling")]
            private string _naHandling;

            [JsonProperty("freq")]
            private string _freq;

            [JsonProperty("seriesId")]
            private string _seriesId;

            public string Fql => _fql;
            public string ConversionMethod => _conversion;
            public string DistributionMethod => _distribution;
            public string NaHandling => _naHandling;
            public string Frequency => _freq;
            public string SeriesId => _seriesId;

            public ChangeResampleObject(string fql, string conversion, string distribution, string naHandling, string frequency, string seriesId) {
                _fql = fql;
                _conversion = conversion;
                _distribution = distribution;
                _naHandling = naHandling;
                _freq = frequency;
                _seriesId = seriesId;
            }
        }
    }
}
