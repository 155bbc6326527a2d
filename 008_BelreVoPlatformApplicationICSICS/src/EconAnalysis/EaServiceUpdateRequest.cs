/*
 * Builds the JSON body of a POST to fql/translateTo/fql. CreatePostRequest is the only way to
 * create an instance, and either AddItem overload appends an SLObject. SerializeRequest then
 * writes the slObjects list as a JSON array. The six-argument overload also attaches a LabelItems
 * object, and the three-argument one leaves it null.
 */
using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    public class EaServiceUpdateRequest : EaServiceRequest {
        public override string SerializeRequest() {
            // Only the list is serialized; HttpMethod and RestfulEndPoint never enter the body.
            return JsonConvert.SerializeObject(slObjects);
        }

        public void AddItem(string fql, string seriesId, string freq, string originalFrequency, string originalFql, string originalDescription) {
            slObjects.Add(new SLObject(fql, seriesId, freq, originalFrequency, originalFql, originalDescription));
        }

        public void AddItem(string fql, string seriesId, string freq) {
            slObjects.Add(new SLObject(fql, seriesId, freq));
        }
        
        private const string _RESTFUL_ENDPOINT = "fql/translateTo/fql";

        /// <summary>
        /// A public mutable field, so items can also be added or removed directly before
        /// serializing; an empty list gives "[]".
        /// </summary>
        public List<SLObject> slObjects = new List<SLObject>();

        /// <summary>
        ///     A class to help serialize only items that should be compared and updated, this avoids
        ///     any items that would slow down the serialization.
        /// </summary>
        public class LabelItems {
            [JsonProperty("origFql")]
            public string OriginalFql { get; set; }

            [JsonProperty("origFreq")]
            public string OriginalFrequency { get; set; }

            [JsonProperty("atlasDescription")]
            public string OriginalDescription { get; set; }

            public LabelItems(string originalFrequency, string originalFql, string originalDescription) {
                OriginalFrequency = originalFrequency;
                OriginalFql = originalFql;
                OriginalDescription = originalDescription;
            }
        }

        public class SLObject {
            [JsonProperty("fql")]
            public string Fql { get; set; }

            [JsonProperty("seriesId")]
            public string SeriesId { get; set; }

            // Frequency this SL will be calculated in (not the orig freq).
            [JsonProperty("frequency")]
            public string Frequency { get; set; }

            /// <summary>
            /// NullValueHandling.Ignore drops the whole labelItems key when the three-argument
            /// constructor was used. This does not apply inside LabelItems: a null
            /// originalDescription is still written as "atlasDescription":null.
            /// </summary>
            [JsonProperty("labelItems", NullValueHandling = NullValueHandling.Ignore)]
            public LabelItems LabelItemsToCheck { get; set; }

            /// <summary>
            /// Chains to the three-argument constructor first, then adds the label fields in the
            /// order frequency, fql, description.
            /// </summary>
            public SLObject(string fql, string seriesId, string freq, string originalFrequency, string originalFql, string originalDescription) : this(fql, seriesId, freq) {
                LabelItemsToCheck = new LabelItems(originalFrequency, originalFql, originalDescription);
            }

            public SLObject(string fql, string seriesId, string freq) {
                Fql = fql;
                SeriesId = seriesId;
                Frequency = freq;
            }
        }

        private EaServiceUpdateRequest(BelreVo.Interop.DataService.HttpMethod_t httpMethod, string restfulEndpoint) {
            HttpMethod = httpMethod;
            RestfulEndPoint = restfulEndpoint;
        }

        public static EaServiceUpdateRequest CreatePostRequest() {
            // Replaces the base class's default GET with POST.
            return new EaServiceUpdateRequest(HttpMethod_t.kHttpMethodPost, _RESTFUL_ENDPOINT);
        }
    }
}
