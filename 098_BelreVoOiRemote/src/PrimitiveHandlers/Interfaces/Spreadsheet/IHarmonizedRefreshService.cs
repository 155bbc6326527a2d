/*
 * Runs a harmonized refresh for the given scope string and options and returns a
 * HarmonizedRefreshResult.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet
{
    public interface IHarmonizedRefreshService
    {
        HarmonizedRefreshResult HarmonizedRefresh(string scope, HarmonizedRefreshPrimitiveOptions options);
    }
}
