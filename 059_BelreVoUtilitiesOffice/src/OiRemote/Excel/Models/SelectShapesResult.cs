using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The result of selecting a shape in Excel.
    /// </summary>
    public class SelectShapesResult
    {
        /// <summary>
        /// Gets a value indicating whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Gets the error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Constructor for a successful selection.
        /// </summary>
        public SelectShapesResult()
        {
            // The parameterless constructor always means success, and the null error is left out
            // of the JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Constructor for a failed selection.
        /// </summary>
        /// <param name="error">The error message.</param>
        public SelectShapesResult(string error)
        {
            // The string overload always means failure and carries the message.
            Success = false;
            Error = error;
        }
    }
}
