/*
 * Builds the JSON body of a POST to recalculateForFreqChange. An instance comes only from
 * CreatePostRequest, and AddRecalcItem adds one RecalcSeriesObject per series, carrying both its
 * original and its target frequency. SerializeRequest writes the list as a JSON array.
 */
using System.Collections.Generic;
using BelreVo.Interop.DataService;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    public class EaServiceRecalculateSeriesRequest : EaServiceRequest {
        private const string _RESTFUL_ENDPOINT = "recalculateForFreqChange";
        /// <summary>
        /// Items keep insertion order and duplicates are kept; an empty list serializes as "[]".
        /// </summary>
        private List<RecalcSeriesObject> RecalcObjects { get; } = new List<RecalcSeriesObject>();

        public void AddRecalcItem(string fql, string conversion, string distribution, string naHandling, string origFreq,
            string frequency, string seriesId) {
            // The argument order differs from ChangeResampleRequest: origFreq comes before
            // frequency, so swapping them swaps the source and target frequencies in the body.
            RecalcObjects.Add(new RecalcSeriesObject(fql, conversion, distribution, naHandling, origFreq, frequency,
                seriesId));
        }

        /// <summary>
        ///     Serializes the request into a JSON string.
        /// </summary>
        /// <returns> The JSON string of the request. </returns>
        public override string SerializeRequest() {
            return JsonConvert.SerializeObject(RecalcObjects);
        }

        /// <summary>
        ///     Creates a new request object for a POST request
        /// </summary>
        /// <returns>EaServiceRecalculateSeriesRequest object</returns>
        public static EaServiceRecalculateSeriesRequest CreatePostRequest() {
            // Replaces the base class's default GET with POST.
            return new EaServiceRecalculateSeriesRequest(BelreVo.Interop.DataService.HttpMethod_t.kHttpMethodPost, _RESTFUL_ENDPOINT);
        }

        /// <summary>
        ///     Explicitly defines a RecalculateSeriesRequest object.
        /// </summary>
        /// <param name="httpMethod"> The http method eg: POST, GET, PUT </param>
        /// <param name="restfulEndPoint">  </param>
        private EaServiceRecalculateSeriesRequest(HttpMethod_t httpMethod, string restfulEndPoint) {
            HttpMethod = httpMethod;
            RestfulEndPoint = restfulEndPoint;
        }

        /// <summary>
        /// OptIn writes only the annotated private fields, so the properties are not serialized.
        /// For example, AddRecalcItem("F", "c", "d", "n", "M", "Q", "7") yields
        /// {"fql":"F","conversion":"c","distribution":"d","naHandling":"n","origFreq":"M","freq":"Q","seriesId":"7"}.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        public class RecalcSeriesObject {
            [JsonProperty("fql")]
            private string _fql;

            [JsonProperty("conversion")]
            private string _conversion;

            [JsonProperty("distribution")]
            private string _distribution;

            [JsonProperty("naHandling")]
            private string _naHandling;

            [JsonProperty("origFreq")]
            private string _origFreq;

            [JsonProperty("freq")]
            private string _freq;

            [JsonProperty("seriesId")]
            private string _seriesId;

            public string Fql => _fql;

            public string ConversionMethod => _conversion;

            public string DistributionMethod => _distribution;

            public string NaHandling => _naHandling;

            public string OriginalFrequency => _origFreq;

            public string Frequency => _freq;

            public string SeriesId => _seriesId;

            public RecalcSeriesObject(string fql, string conversion, string distribution, string naHandling, string origFreq,
                string freq, string seriesId) {
                _fql = fql;
                _conversion = conversion;
                _distribution = distribution;
                _naHandling = naHandling;
                _origFreq = origFreq;
                _freq = freq;
                _seriesId = seriesId;
            }
        }
    }
}
