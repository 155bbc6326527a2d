/*
 * Exposes spreadsheet.charting.getChartImageAsBase64, forwarding chart target options to the
 * injected service and returning its result unchanged.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    public class GetChartImageAsBase64PrimitiveHandler : IPrimitiveHandler
    {
        private readonly IGetChartImageAsBase64Service _service;

        public GetChartImageAsBase64PrimitiveHandler(IGetChartImageAsBase64Service service)
        {
            _service = service ?? throw new System.ArgumentNullException(nameof(service));
        }

        public string Name => "spreadsheet.charting.getChartImageAsBase64";

        public GetChartImageAsBase64Result Invoke(ChartTargetOptions options = null)
        {
            // A null options argument is replaced by a default ChartTargetOptions, so the service
            // never receives null from this handler.
            return _service.GetChartImageAsBase64(options ?? new ChartTargetOptions());
        }
    }
}
