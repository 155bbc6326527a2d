namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the protect sheet operation.
    /// </summary>
    public class ProtectSheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the protect sheet result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public ProtectSheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
