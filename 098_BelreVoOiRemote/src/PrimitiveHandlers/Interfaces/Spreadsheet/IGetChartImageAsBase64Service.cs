/*
 * Produces a Base64 chart image result for the chart selected by ChartTargetOptions.
 */
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet
{
    public interface IGetChartImageAsBase64Service
    {
        GetChartImageAsBase64Result GetChartImageAsBase64(ChartTargetOptions options);
    }
}
