/*
 * Generic envelope for EAS replies, plus its status and message-visibility enums.
 */
using System;
using System.ComponentModel;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    /// Status is read and written as the strings "Success" and "Failure" rather than as numbers.
    /// </summary>
    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    [Serializable]
    public enum EaServiceStatus {
        Success,
        Failure
    }

    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class EaServiceResponse<T> {
        [JsonProperty("Status")] 
        public EaServiceStatus Status { get; set; }

        [JsonProperty("Message")] 
        public string Message { get; set; }

        /// <summary>
        /// Under OptIn, Visibility and ResponseData lack JsonProperty. They are never read from or
        /// written to JSON and must be set in code.
        /// </summary>
        public MessageVisibility Visibility { get; set; }

        //Get/Set data
        public T ResponseData { get; set; }
    }

    public enum MessageVisibility {
        [Description("NONE")] None,
        [Description("LOG")] Log,
        [Description("LOG_AND_ERROR")] LogAndError
    }
}
