using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Main class for the GetCellErrors Primitive. This class has the handler that
    /// will receive the requests from the client side and will invoke the service to return
    /// a summary of errors for a worksheet/range.
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    public class GetCellErrorsPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.getCellErrors";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetCellErrorsPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetCellErrorsPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so every later call can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes <see cref="ISpreadsheetHandler.GetCellErrors"/>.
        /// </summary>
        /// <param name="options">The options.</param>
        /// <returns>A <see cref="GetCellErrorsResult"/>.</returns>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public GetCellErrorsResult Invoke(GetCellErrorsOptions options = null)
        {
            // Options may be null here, because it is forwarded without a default. The spreadsheet
            // handler decides what a null options object means.
            return _spreadsheetHandler.GetCellErrors(options);
        }
    }
}
