using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting
{
    /// <summary>
    /// Checks the chart options before delegating, so bad input is reported as a primitive
    /// exception instead of failing inside the chart handler.
    /// </summary>
    public class AddExcelChartPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetChartHandler _spreadsheetChartHandler;

        /// <inheritdoc cref="AddExcelChartPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetChartHandler"/> is null</exception>
        public AddExcelChartPrimitiveHandler(ISpreadsheetChartHandler spreadsheetChartHandler)
        {
            _spreadsheetChartHandler = spreadsheetChartHandler ?? throw new ArgumentNullException(nameof(spreadsheetChartHandler));
        }

        /// <summary>
        /// The unique name of this primitive.
        /// </summary>
        public string Name => "spreadsheet.charting.addExcelChart";

        /// <summary>
        /// Adds a Excel chart to the current sheet or the specified sheet.
        /// </summary>
        /// <param name="options">
        /// Chart options that specify chart type (<see cref="ExtendedXlChartType"/>), 
        /// a source data range, size and position of the chart, and additional options specific to PowerPoint charts (e.g. input to 'Insert Data')
        /// </param>
        /// <returns>
        /// After attempting to create the chart, this method returns a <see cref="ChartInfo"/>
        /// <para>On success</para><c>Success = true</c>
        /// 
        /// <para>ChartInfo.Message contains information about the chart that was created.</para>
        /// ChartInfo.Message Values:
        /// 'We were unable to add the specified chart type.' - Unable to add chart. Returned only when there is an exception.
        /// A message lists the column and row labels and values [string] - returned on success.
        ///
        /// <para>On failure</para><c>Success = false</c>
        /// ChartInfo.Message values:
        /// Failed to draw the chart - Could not add the specified chart type.
        /// Plugin unable to retrieve data from specified range - Output from the chart type's underlying plugin was empty.
        /// The data specified is not valid for the selected chart type - Plugin output was not valid.
        /// Plugin returned no data - Plugin output contained null properties.
        /// Invalid success flag returned from the server - An unexpected value was returned when retrieving a plugin's output data.
        /// Failed to create a chart of the specified type with the supplied data source range. - No plugin output and no exception was thrown while attempting to add the chart.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// The options or the source range were null.
        /// </exception>
        /// <exception cref="InvalidArgumentPrimitiveException">
        /// The chart type was not valid.
        /// </exception>
        public ChartInfo Invoke(AddExcelChartOptions options)
        {
            // The checks run in order: options, then source range, then chart type. A request with
            // several problems reports only the first one.
            if (options == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(options));
            }

            // Attempting to add a chart without a source range will throw an exception
            if (string.IsNullOrEmpty(options.SourceRange))
            {
                // An empty source range is reported the same way as a null one, as a missing
                // argument.
                throw new ArgumentNullPrimitiveException(nameof(options.SourceRange));
            }

            // An invalid chart type will throw an exception during COM cast
            if (options.ChartType == ExtendedXlChartType.unknown || !Enum.IsDefined(typeof(ExtendedXlChartType), options.ChartType))
            {
                // The unknown member is rejected explicitly even though it is defined in the enum.
                // Values cast from integers that match no member are rejected too, so only named
                // chart types reach the COM cast.
                throw new InvalidArgumentPrimitiveException($"Invalid chart type: {options.ChartType}");
            }

            // Failures after validation come back in ChartInfo with Success set to false rather
            // than as exceptions.
            return _spreadsheetChartHandler.AddExcelChart(options);
        }
    }
}
