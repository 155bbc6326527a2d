using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Primitive handler for removing a series from a chart.
    /// </summary>
    public class RemoveSeriesFromChartPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// All removal work is delegated to this handler, which the primitive cannot run without.
        /// </summary>
        private readonly ISpreadsheetChartHandler _spreadsheetHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="RemoveSeriesFromChartPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">The spreadsheet chart handler.</param>
        public RemoveSeriesFromChartPrimitiveHandler(ISpreadsheetChartHandler spreadsheetHandler)
        {
            // Rejecting null here means Invoke never has to check the handler before forwarding.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "spreadsheet.charting.removeSeriesFromChart";

        /// <summary>
        /// Invokes the underlying <see cref="ISpreadsheetChartHandler.RemoveSeriesFromChart"/> implementation.
        /// </summary>
        public ChartOperationResult Invoke(RemoveSeriesFromChartOptions options)
        {
            // Options go through unchanged, including null, so the chart handler decides what a
            // missing target means.
            return _spreadsheetHandler.RemoveSeriesFromChart(options);
        }
    }
}
