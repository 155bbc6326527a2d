using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Results object for AddNamedRange
    /// </summary>
    public class AddNamedObjectResult
    {
        /// <summary>
        /// Gets a value indicating whether if the named range was added
        /// </summary>
        [JsonProperty(PropertyName = "success")]
        public bool Success { get; }

        /// <summary>
        /// Gets an error message of what went wrong
        /// </summary>
        [JsonProperty(PropertyName = "error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Initializes a new instance of AddNamedObjectResult class
        /// </summary>
        public AddNamedObjectResult()
        {
            // The parameterless constructor means success. Error stays null and the ignore
            // handling omits it from the JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Initializes a new instance of AddNamedObjectResult class
        /// </summary>
        /// <param name="error">Failure message</param>
        public AddNamedObjectResult(string error)
        {
            // The string constructor always means failure. Success is false even when the error
            // text is null or empty.
            Success = false;
            Error = error;
        }
    }
}
