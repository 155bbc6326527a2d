using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Represents the result of a shape deletion operation.
    /// </summary>
    public class DeleteShapeResult
    {
        /// <summary>
        /// Indicates whether the shape deletion operation succeeded.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// An error message describing why the operation failed.
        /// This property is <c>null</c> if the operation succeeded.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Creates a successful result indicating that the shape
        /// was deleted successfully.
        /// </summary>
        public DeleteShapeResult()
        {
            // The parameterless constructor means success; any failure must go through the string
            // overload.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Creates a failed result containing an error message.
        /// </summary>
        /// <param name="error">
        /// A message describing why the deletion failed.
        /// This value should not be <c>null</c> when failure occurs.
        /// </param>
        public DeleteShapeResult(string error)
        {
            // A null error passed here still gives Success false, but "error" is then left out of
            // the JSON.
            Success = false;
            Error = error;
        }
    }
}
