using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Primitive handler for <c>spreadsheet.charting.addSeriesToChart</c>.
    /// </summary>
    public class AddSeriesToChartPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Despite its name, this field holds the chart handler, not the spreadsheet handler.
        /// </summary>
        private readonly ISpreadsheetChartHandler _spreadsheetHandler;

        /// <inheritdoc cref="AddSeriesToChartPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> is null</exception>
        public AddSeriesToChartPrimitiveHandler(ISpreadsheetChartHandler spreadsheetHandler)
        {
            // Held for the lifetime of the handler; the constructor guarantees it is never null.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// The unique name of this primitive
        /// </summary>
        public string Name => "spreadsheet.charting.addSeriesToChart";

        /// <summary>
        /// Add one or more series to the specified chart.
        /// </summary>
        /// <param name="options">
        /// A <see cref="AddSeriesToChartOptions" />
        /// 
        /// <para><see cref="AddSeriesToChartOptions.ChartId" /> The chart to add series</para>
        /// <para><see cref="AddSeriesToChartOptions.AddedSeries" /> The range to add sereis</para>
        /// </param>
        public AddSeriesToChartResult Invoke(AddSeriesToChartOptions options)
        {
            // Options are not checked here; a null options object, an unknown chart id or an empty
            // series range is handled only by the chart handler.
            return _spreadsheetHandler.AddSeriesToChart(options);
        }
    }
}
