namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the unprotect sheet operation.
    /// </summary>
    public class UnprotectSheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the unprotect sheet result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public UnprotectSheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
