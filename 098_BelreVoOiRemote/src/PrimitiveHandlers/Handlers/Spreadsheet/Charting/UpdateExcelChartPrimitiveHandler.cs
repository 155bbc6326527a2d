using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Unlike adding a chart, no validation happens here; a null or invalid options object reaches
    /// the chart handler, and problems come back in the result.
    /// </summary>
    public class UpdateExcelChartPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetChartHandler _chartHandler;

        /// <inheritdoc cref="UpdateExcelChartPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="chartHandler"/> is null</exception>
        public UpdateExcelChartPrimitiveHandler(ISpreadsheetChartHandler chartHandler)
        {
            // Held for the lifetime of the handler; the constructor guarantees it is never null.
            _chartHandler = chartHandler ?? throw new ArgumentNullException(nameof(chartHandler));
        }

        /// <summary>
        /// The unique name of this primitive.
        /// </summary>
        public string Name => "spreadsheet.charting.updateExcelChart";

        /// <summary>
        /// Updates a chart on the current sheet that has the specified <see cref="UpdateExcelChartOptions.ChartId"/>.
        /// </summary>
        /// <param name="options">
        /// Updated chart options. Only the parameters specified will updat the existing chart.
        /// </param>
        /// <returns>
        /// <para>On success</para><c>Success = true</c>
        /// ChartOperationResult.Value contains metadata about the chart before it was updated.
        /// 
        /// <para>On failure</para><c>Success = false</c>
        /// ChartOperationResult.Error values:
        /// 'Cannot retrieve properties given not ChartInfo was provided' - invalid <see cref="UpdateExcelChartOptions.ChartId"/>
        /// Failed to delete chart. Update failed. - there's an issue updating the chart. Often caused Slicers or timeline.
        /// Failed to create chart. Update failed. - after the chart is deleted, the creationg failed. Undo the chart.
        /// </returns>
        public ChartOperationResult Invoke(UpdateExcelChartOptions options)
        {
            // An update deletes the chart and creates it again, so a failure part way can leave
            // the chart deleted; the result's error text says which step failed.
            return _chartHandler.UpdateExcelChart(options);
        }
    }
}
