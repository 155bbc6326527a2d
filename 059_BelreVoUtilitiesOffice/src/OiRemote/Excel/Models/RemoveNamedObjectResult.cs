using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Results object for RemoveNamedRange
    /// </summary>
    public class RemoveNamedObjectResult
    {
        /// <summary>
        /// Gets a value indicating whether if the named range was removed
        /// </summary>
        [JsonProperty(PropertyName = "success")]
        public bool Success { get; }

        /// <summary>
        /// Gets an error message of what went wrong
        /// </summary>
        [JsonProperty(PropertyName = "error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Initializes a new instance of RemoveNamedObjectResult class
        /// </summary>
        public RemoveNamedObjectResult()
        {
            // The parameterless constructor means success. Error stays null and is left out of the
            // JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Initializes a new instance of RemoveNamedObjectResult class
        /// </summary>
        /// <param name="error">Failure message</param>
        public RemoveNamedObjectResult(string error)
        {
            // Passing any error string, including null, marks the result as failed.
            Success = false;
            Error = error;
        }
    }
}
