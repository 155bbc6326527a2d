using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of modifying worksheet operations.
    /// </summary>
    public class ModifyWorksheetResult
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
        /// Constructor for the base class.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public ModifyWorksheetResult(bool isSuccess, string? error = null)
        {
            // Error is optional, so a success built here carries no error key in the JSON.
            Success = isSuccess;
            Error = error;
        }
    }
}
