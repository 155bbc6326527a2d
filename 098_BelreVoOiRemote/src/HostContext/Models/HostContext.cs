using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using BelreVo.OiRemote.HostContext.Enums;
using BelreVo.OiRemote.HostContext.Json;


namespace BelreVo.OiRemote.HostContext.Models
{
    /// <summary>
    /// POCO for host context.
    /// POCOs should be kept as POCOs (no methods or behavioral constructs).
    /// </summary>
    public class HostContext
    {
        /// <summary>
        /// This is nullable, so an unknown host can be represented; unlike the version fields it is
        /// still written as null.
        /// </summary>
        [JsonProperty("appType")]
        public HostContextAppType? HostContextAppType { get; set; }

        [JsonProperty("uiType")]
        public HostContextUiType HostContextUiType { get; set; }

        [JsonProperty("atlasVersion", NullValueHandling = NullValueHandling.Ignore)]
        public string AtlasVersion { get; set; }

        [JsonProperty("officeVersion", NullValueHandling = NullValueHandling.Ignore)]
        public string OfficeVersion { get; set; }

        [JsonProperty("officeBuild", NullValueHandling = NullValueHandling.Ignore)]
        public string OfficeBuild { get; set; }

        [JsonProperty("isDebugMode")]
        public bool IsDebugMode { get; set; }

        // Always "office-com" for Office add-ins
        [JsonProperty("type")]
        public string Type { get; } = "office-com";
    }
}
