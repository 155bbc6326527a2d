namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the delete  operation.
    /// </summary>
    public class DeleteWorksheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the delete result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public DeleteWorksheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
