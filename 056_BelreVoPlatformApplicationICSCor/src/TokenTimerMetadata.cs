/*
 * Carries string, boolean and numeric settings to and from JSON using opt-in member serialization.
 * Only properties marked with JsonProperty are read or written, under the names given in the
 * attributes.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Core
{
    [JsonObject(MemberSerialization.OptIn), Serializable]
    public class TokenTimerMetadata
    {
        [JsonProperty("StartType")]
        public string StartType { get; set; }

        /// <summary>
        /// The JSON keys ChartTemplate, Styleset and MultipleInstances differ from their property
        /// names. Renaming one of those properties keeps the JSON format, while changing an
        /// attribute string changes it.
        /// </summary>
        [JsonProperty("ChartTemplate")]
        public string ChartTemplateFilePath { get; set; }

        [JsonProperty("Styleset")]
        public string StylesetFilePath { get; set; }

        [JsonProperty("Identifier")]
        public string Identifier { get; set; }

        [JsonProperty("IsFendemexRunning")]
        public bool IsFendemexRunning { get; set; }

        [JsonProperty("IsThirdpipeFailing")]
        public bool IsThirdpipeFailing { get; set; }

        [JsonProperty("MultipleInstances")]
        public bool MultipleInstances { get; set; }

        [JsonProperty("StartupTime")]
        public long StartupTime { get; set; }

        [JsonProperty("HostProcess")]
        public string HostProcess { get; set; }

        [JsonProperty("StartupReason")]
        public string StartupReason { get; set; }
    }
}
