using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.setSheetZoom. It forwards the zoom value without checking its range.
    /// </summary>
    public class SetSheetZoomPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.setSheetZoom";

        /// <summary>
        /// Initializes a new instance of the <see cref="SetSheetZoomPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public SetSheetZoomPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.SetSheetZoom"/> method. Handles errors when available
        /// and returns the full result.
        /// </summary>
        /// <param name="zoom">The value to set the zoom to.</param>
        /// <returns>
        /// A <see cref="SetSheetZoomResult"/>. Handles errors when available.
        /// </returns>
        /// <exception cref="ParameterValidationException">Provided <paramref name="zoom"/> is not valid.</exception>
        public SetSheetZoomResult Invoke(int zoom, SetSheetZoomOptions options = null)
        {
            // The zoom value and null options are passed on unchanged, so the allowed zoom range
            // is enforced only by the spreadsheet handler.
            return _spreadsheetHandler.SetSheetZoom(zoom, options);
        }
    }
}
