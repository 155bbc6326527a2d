using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of copying a worksheet.
    /// </summary>
    public class CopyWorksheetResult
    {
        /// <summary>
        /// Whether the copy operation succeeded.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Error message if the copy failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Creates a successful copy result.
        /// </summary>
        public CopyWorksheetResult()
        {
            // The parameterless constructor always means success, and Error stays null so it is
            // left out of the JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Creates a failed copy result.
        /// </summary>
        /// <param name="error">The error message.</param>
        public CopyWorksheetResult(string error)
        {
            // The string overload always means failure, so an error message never travels with
            // success set to true.
            Success = false;
            Error = error;
        }
    }
}
