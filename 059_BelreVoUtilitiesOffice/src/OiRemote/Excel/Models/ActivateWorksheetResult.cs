namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the activate operation.
    /// </summary>
    public class ActivateWorksheetResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the activate result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public ActivateWorksheetResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
