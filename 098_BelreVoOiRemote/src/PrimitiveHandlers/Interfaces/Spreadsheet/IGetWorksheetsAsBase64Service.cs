/*
 * Returns worksheets encoded as one Base64 string, as chosen by the options.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet
{
    public interface IGetWorksheetsAsBase64Service
    {
        string GetWorksheetsAsBase64(GetWorksheetsAsBase64Options options);
    }
}
