using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Provide the workbook's add picture from base 64 method.
    /// </summary>
    public interface IExcelAddPictureFromBase64
    {
        /// <summary>
        /// Adds a picture to a worksheet from a base 64 string.
        /// </summary>
        /// <param name="imageBase64"> The picture in base 64.</param>
        /// <param name="options"> Where the picture goes and its size.</param>
        WorkbookPicture AddPicture(string imageBase64, AddImageOptions options);
    }
}
