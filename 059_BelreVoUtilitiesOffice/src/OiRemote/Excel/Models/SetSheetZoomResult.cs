using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the result of the setSheetZoom operation.
    /// </summary>
    public class SetSheetZoomResult : ModifyWorksheetResult
    {
        /// <summary>
        /// Constructor for the set sheet zoom result.
        /// </summary>
        /// <param name="isSuccess">Whether the operation succeeded.</param>
        /// <param name="error">The error message if the operation failed.</param>
        public SetSheetZoomResult(bool isSuccess, string? error = null)
            : base(isSuccess, error)
        {
        }
    }
}
