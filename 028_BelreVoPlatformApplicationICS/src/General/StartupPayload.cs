using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class ConfigurationInfo
    {
        private const int FallbackDocumentCacheCapacity = 75;

        [JsonProperty("BatchJobChartLimit")]
        public int BatchJobChartLimit { get; set; }

        [JsonProperty("FullSubscriptionLimit")]
        public int FullSubscriptionLimit { get; set; }

        [JsonProperty("PrimaryIdentifierSerializationLimit")]
        public int PrimaryIdentifierSerializationLimit { get; set; }

        /// <summary>
        /// A nullable backing property lets a missing JSON value be told apart from an explicit
        /// false.
        /// </summary>
        [JsonProperty("UseLegacyFetchStrategy")]
        private bool? UseLegacyFetchStrategyProp { get; set; }

        public bool UseLegacyFetchStrategy
        {
            get
            {
                // Q: Why do we default to using the legacy strategy over the new one?
                // A: We don't fully trust the new one out of the box, so we default to legacy until we're confident the new one works as well.
                return UseLegacyFetchStrategyProp ?? true;
            }
        }

        [JsonProperty("DocumentCacheCapacity")]
        private int? DocumentCacheCapacityProp { get; set; }

        public int DocumentCacheCapacity
        {
            // When the payload omits DocumentCacheCapacity, the capacity falls back to 75.
            get { return DocumentCacheCapacityProp ?? FallbackDocumentCacheCapacity; }
        }
    }

    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class StartupPayload
    {
        [JsonProperty("ConfigInfo")]
        public ConfigurationInfo ConfigInfo { get; set; }

        [JsonProperty("ApplicationSettings")]
        public string ApplicationSettings { get; set; }

        [JsonProperty("UserPropertyLabels")]
        public string UserPropertyLabels { get; set; }
    }
}
