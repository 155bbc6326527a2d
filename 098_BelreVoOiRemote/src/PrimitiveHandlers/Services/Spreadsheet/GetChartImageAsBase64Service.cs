/*
 * Finds one chart in a running Excel instance using the workbook, sheet and index options, exports
 * it as PNG bytes and returns them base64-encoded inside a data URI. The method does not throw:
 * errors in finding the chart and in exporting it are both caught and returned as Success false
 * with the exception message. Only export errors are also logged.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO.Abstractions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;
using Convert = System.Convert;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet
{
    /// <summary>
    /// Exports an Excel chart and returns it as a PNG base64 <c>data:</c> URI.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public partial class GetChartImageAsBase64Service : IGetChartImageAsBase64Service
    {
        private readonly SpreadsheetChartHandler _chartHandler;
        private readonly ExcelChartExporter _exporter;

        public GetChartImageAsBase64Service(
            Application excelInteropApp,
            IFileSystem fileSystem)
        {
            // Both dependencies are checked in the constructor, so a null argument fails here
            // rather than on the first export call.
            if (excelInteropApp == null) throw new ArgumentNullException(nameof(excelInteropApp));
            _chartHandler = new SpreadsheetChartHandler(excelInteropApp);
            _exporter = new ExcelChartExporter(fileSystem ?? throw new ArgumentNullException(nameof(fileSystem)));
        }

        public GetChartImageAsBase64Result GetChartImageAsBase64(ChartTargetOptions options)
        {
            // A null options object becomes a default instance, and the resolver decides how to
            // handle unset targets.
            options = options ?? new ChartTargetOptions();
            var result = new GetChartImageAsBase64Result();

            Chart chart;
            // Finding the chart has its own try block, so its failures return before export and
            // are not logged.
            try
            {
                chart = _chartHandler.ResolveTargetChart(options.WorkbookName, options.SheetRef, options.ChartIndex);
            }
            catch (Exception ex)
            {
                result.Success = false;
                result.Error = ex.Message;
                return result;
            }

            try
            {
                var bytes = _exporter.ExportChartImageAsBytes(chart, "png");
                // Empty output counts as a failure, so the result never holds a data URI with
                // nothing after the comma.
                if (bytes == null || bytes.Length == 0)
                {
                    result.Success = false;
                    result.Error = "Export returned empty data. The chart could not be exported as PNG.";
                    return result;
                }

                var base64 = Convert.ToBase64String(bytes);
                // For example, the bytes 0x89 0x50 0x4E encode to "iVBO", giving
                // "data:image/png;base64,iVBO".
                result.DataUri = $"data:image/png;base64,{base64}";
                result.Success = true;
                return result;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("GetChartImageAsBase64 failed", ex);
                result.Success = false;
                result.Error = ex.Message;
                return result;
            }
        }
    }
}
