using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Primitive handler for updating series in a chart.
    /// </summary>
    public class UpdateSeriesInChartPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Every call is forwarded to this handler, so it is fixed at construction and never
        /// reassigned.
        /// </summary>
        private readonly ISpreadsheetChartHandler _spreadsheetHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="UpdateSeriesInChartPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">The spreadsheet chart handler.</param>
        public UpdateSeriesInChartPrimitiveHandler(ISpreadsheetChartHandler spreadsheetHandler)
        {
            // A missing handler fails here at construction, not later when the primitive is first
            // invoked.
            _spreadsheetHandler = spreadsheetHandler ?? throw new System.ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "spreadsheet.charting.updateSeriesInChart";

        /// <summary>
        /// Invokes the primitive operation.
        /// </summary>
        /// <param name="options">The options for the operation.</param>
        /// <returns>The result of the chart operation.</returns>
        public ChartOperationResult Invoke(UpdateSeriesInChartOptions options)
        {
            // Options are passed through unchecked, so null handling and validation are left to
            // the chart handler.
            return _spreadsheetHandler.UpdateSeriesInChart(options);
        }
    }
}
