namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the rename operation.
    /// </summary>
    public class RenameWorksheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the rename result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public RenameWorksheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
