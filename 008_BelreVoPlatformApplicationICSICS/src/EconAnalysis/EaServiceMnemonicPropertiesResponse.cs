/*
 * Maps one mnemonic's properties from JSON. The supportedFrequencies key fills SourceFrequencies,
 * and the rest map by name. Any absent key leaves its property null.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceMnemonicPropertiesResponse {
        [JsonProperty("mnemonic")]
        public string Mnemonic { get; set; }

        [JsonProperty("supportedFrequencies")]
        public IEnumerable<string> SourceFrequencies { get; set; }

        [JsonProperty("conversion")]
        public string ConversionMethod { get; set; }

        [JsonProperty("distribution")]
        public string DistributionMethod { get; set; }

        [JsonProperty("naHandling")]
        public string NaHandling { get; set; }
    }
}
