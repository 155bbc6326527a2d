using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Describes the result of the export client ready workbook procedure.
    /// </summary>
    public class ExportClientReadyWorkbookResult
    {
        /// <summary>
        /// Indicates if the procedure was successful or not.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Workbook name, null otherwise.
        ///  </summary>
        [JsonProperty("workbookName", NullValueHandling = NullValueHandling.Ignore)]
        public string WorkbookName { get; }

        /// <summary>
        /// Error message, null if success, otherwise error.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Private so results come only from Succeeded or Failed, which keeps success paired with a
        /// workbook name and failure paired with an error.
        /// </summary>
        private ExportClientReadyWorkbookResult(bool success, string workbookName, string error)
        {
            Success = success;
            // Null on failure, and the null handling on the property then omits the key from the
            // JSON.
            WorkbookName = workbookName;
            Error = error;
        }

        /// <summary>
        /// Build a successful result.
        /// </summary>
        public static ExportClientReadyWorkbookResult Succeeded(string workbookName) =>
            new ExportClientReadyWorkbookResult(true, workbookName, null);

        /// <summary>
        /// Build a failed result.
        /// </summary>
        public static ExportClientReadyWorkbookResult Failed(string error) =>
            new ExportClientReadyWorkbookResult(false, null, error);
    }
}
