using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of a chart operation.
    /// </summary>
    public partial class ChartOperationResult
    {
        /// <summary>
        /// Indicates whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; set; }

        /// <summary>
        /// Error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; set; }

        /// <summary>
        /// List of properties that were applied.
        /// </summary>
        [JsonProperty("appliedProperties", NullValueHandling = NullValueHandling.Ignore)]
        public List<string>? AppliedProperties { get; set; }

        /// <summary>
        /// Warnings about invalid values that were skipped.
        /// </summary>
        [JsonProperty("warnings", NullValueHandling = NullValueHandling.Ignore)]
        public List<string>? Warnings { get; set; }

        /// <summary>
        /// Initializes a new instance with empty properties and warnings.
        /// </summary>
        public ChartOperationResult()
        {
            // Both lists start empty rather than null, so they are serialized as empty arrays
            // unless a caller sets them to null.
            AppliedProperties = new List<string>();
            Warnings = new List<string>();
        }
    }
}
