using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the move operation.
    /// </summary>
    public class MoveSheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// The name of the moved worksheet.
        /// </summary>
        [JsonProperty("name", NullValueHandling = NullValueHandling.Ignore)]
        public string? Name { get; }

        /// <summary>
        /// The original index of the moved worksheet.
        /// </summary>
        [JsonProperty("originalIndex", NullValueHandling = NullValueHandling.Ignore)]
        public int? OriginalIndex { get; }

        /// <summary>
        /// The new index of the moved worksheet.
        /// </summary>
        [JsonProperty("newIndex", NullValueHandling = NullValueHandling.Ignore)]
        public int? NewIndex { get; }

        /// <summary>
        /// The original workbook name of the moved worksheet.
        /// </summary>
        [JsonProperty("originalWorkbookName", NullValueHandling = NullValueHandling.Ignore)] // NOSONAR S3459: Properties initialized by JSON deserialization
        public string? OriginalWorkbookName { get; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// The new workbook name of the moved worksheet.
        /// </summary>
        [JsonProperty("newWorkbookName", NullValueHandling = NullValueHandling.Ignore)]
        public string? NewWorkbookName { get; }

        /// <summary>
        /// Constructor for the move result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public MoveSheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }

        /// <summary>
        /// Constructor for a complete move result.
        /// </summary>
        /// <param name="name">The name of the moved worksheet.</param>
        /// <param name="originalIndex">The original index of the moved worksheet.</param>
        /// <param name="newIndex">The new index of the moved worksheet.</param>
        /// <param name="originalWorkbookName">The original workbook name of the moved worksheet.</param>
        /// <param name="newWorkbookName">The new workbook name of the moved worksheet.</param>
        public MoveSheetResult(string name, int originalIndex, int newIndex, string originalWorkbookName, string newWorkbookName)
            : base(true, null)
        {
            // This overload always reports success; the base is called with true and no error.
            Name = name;
            // OriginalIndex and NewIndex are nullable so the short constructor can leave them
            // unset, and then they are left out of the JSON.
            OriginalIndex = originalIndex;
            NewIndex = newIndex;
            // Both workbook names are recorded, so a move within one workbook reports the same
            // name twice.
            OriginalWorkbookName = originalWorkbookName;
            NewWorkbookName = newWorkbookName;
        }
    }
}
