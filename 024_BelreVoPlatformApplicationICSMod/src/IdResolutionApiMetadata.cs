/*
 * Newtonsoft.Json maps this serializable holder to and from JSON objects with "name" and "ticker"
 * fields.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class IdResolutionApiMetadata
    {
        /// <summary>
        /// The JSON key "name" fills CompanyName, so the wire name differs from the property name.
        /// </summary>
        [JsonProperty("name")]
        public String CompanyName { get; set; }

        [JsonProperty("ticker")]
        public String Ticker { get; set; }
    }
}
