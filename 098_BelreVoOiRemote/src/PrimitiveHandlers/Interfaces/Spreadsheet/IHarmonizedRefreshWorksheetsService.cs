/*
 * Runs a harmonized refresh of worksheets chosen by the options and returns nothing.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet
{
    public interface IHarmonizedRefreshWorksheetsService
    {
        void HarmonizedRefresh(HarmonizedRefreshWorksheetsPrimitiveOptions options);
    }
}
