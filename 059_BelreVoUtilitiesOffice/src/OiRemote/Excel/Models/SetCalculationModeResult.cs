using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of setting the calculation mode in Excel.
    /// </summary>
    public class SetCalculationModeResult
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
        /// Default constructor for success case.
        /// </summary>
        public SetCalculationModeResult()
        {
            // The parameterless constructor always means success, and the null error is left out
            // of the JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Constructor for error case.
        /// </summary>
        /// <param name="error">The error message.</param>
        public SetCalculationModeResult(string error)
        {
            // The string overload always means failure and carries the message.
            Success = false;
            Error = error;
        }
    }
}
