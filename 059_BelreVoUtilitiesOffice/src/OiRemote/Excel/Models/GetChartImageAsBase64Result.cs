using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Returned from the backing excel assistance.
    /// </summary>
    public class GetChartImageAsBase64Result
    {
        /// <summary>
        /// Returns true when the chart could be converted into a base64 image.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; set; }

        /// <summary>
        /// Base64 string of the chart.
        /// </summary>
        [JsonProperty("dataUri", NullValueHandling = NullValueHandling.Ignore)]
        public string DataUri { get; set; }

        /// <summary>
        /// Error message.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; set; }
    }
}
