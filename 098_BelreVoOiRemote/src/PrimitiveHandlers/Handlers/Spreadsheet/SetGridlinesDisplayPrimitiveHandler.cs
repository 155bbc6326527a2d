using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.setGridlinesDisplay, which turns gridlines on or off according to the
    /// display flag.
    /// </summary>
    public class SetGridlinesDisplayPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.setGridlinesDisplay";

        /// <summary>
        /// Initializes a new instance of the <see cref="SetGridlinesDisplayPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public SetGridlinesDisplayPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.SetGridlinesDisplay"/> method.
        /// </summary>
        /// <param name="display">The display value for the worksheet</param>
        /// <param name="options">options</param>
        public SimpleSuccessResponse Invoke(bool display, GridlinesOptions options = null)
        {
            // Null options are forwarded without a default, so the spreadsheet handler chooses
            // which sheet is affected.
            return _spreadsheetHandler.SetGridlinesDisplay(display, options);
        }
    }
}
