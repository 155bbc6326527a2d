/*
 * Groups the services that return worksheets and chart images as Base64 into one object, which
 * ExcelPrimitiveHandlersFactory takes as one parameter and unpacks into its own fields.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Spreadsheet
{
    internal class ExcelBase64Dependencies
    {
        public IGetWorksheetsAsBase64Service GetWorksheetsAsBase64Service { get; }

        public IGetChartImageAsBase64Service GetChartImageAsBase64Service { get; }

        public ExcelBase64Dependencies(IGetWorksheetsAsBase64Service getWorksheetsAsBase64Service,
            IGetChartImageAsBase64Service getChartImageAsBase64Service)
        {
            // Both properties are checked here and have no setter, so a built instance never
            // exposes a null service; the factory relies on this and does not check them again.
            GetWorksheetsAsBase64Service = getWorksheetsAsBase64Service ??
                                           throw new ArgumentNullException(nameof(getWorksheetsAsBase64Service));
            GetChartImageAsBase64Service = getChartImageAsBase64Service ??
                                           throw new ArgumentNullException(nameof(getChartImageAsBase64Service));
        }
    }
}
