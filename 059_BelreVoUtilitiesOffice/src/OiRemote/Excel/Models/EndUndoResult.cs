using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of end undo operation.
    /// </summary>
    public class EndUndoResult
    {
        /// <summary>
        /// Indicates whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Creates a successful result with no additional resource information.
        /// </summary>
        public EndUndoResult()
        {
            // Error stays null on success, so only success is serialized.
            Success = true;
        }

        /// <summary>
        /// Creates a failed result with an error message.
        /// </summary>
        /// <param name="error">The error message.</param>
        public EndUndoResult(string error)
        {
            // The string overload always means failure.
            Success = false;
            Error = error;
        }
    }
}
