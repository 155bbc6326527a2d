using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Primitive handler to get charts.
    /// </summary>
    internal class GetChartsPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Supplies the chart list and is set once at construction.
        /// </summary>
        private readonly ISpreadsheetChartHandler _chartHandler;

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "spreadsheet.charting.getCharts";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetChartsPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="chartHandler">The chart handler.</param>
        public GetChartsPrimitiveHandler(ISpreadsheetChartHandler chartHandler)
        {
            // A missing chart handler is rejected at construction.
            _chartHandler = chartHandler ?? throw new ArgumentNullException(nameof(chartHandler));
        }

        /// <summary>
        /// Invokes the primitive operation.
        /// </summary>
        /// <param name="options">The options for getting charts.</param>
        /// <returns>A list of chart objects.</returns>
        public List<IWorkbookObject> Invoke(GetChartsOptions options = null)
        {
            // Unlike the image primitive, null options are passed straight through instead of
            // being replaced with defaults.
            return _chartHandler.GetCharts(options);
        }
    }
}
