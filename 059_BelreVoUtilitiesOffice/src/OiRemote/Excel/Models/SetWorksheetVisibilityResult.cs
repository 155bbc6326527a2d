using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the set worksheet visibility operation.
    /// </summary>
    public class SetWorksheetVisibilityResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the set worksheet visibility result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public SetWorksheetVisibilityResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
