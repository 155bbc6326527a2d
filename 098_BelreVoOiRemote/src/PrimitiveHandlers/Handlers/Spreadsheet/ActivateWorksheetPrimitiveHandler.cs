using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler that enables the activation of a worksheet
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    internal class ActivateWorksheetPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.activateWorksheet";

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivateWorksheetPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ActivateWorksheetPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.ActivateWorksheet"/> method. Handles errors when available
        /// and returns the full result.
        /// </summary>
        /// <returns>
        /// A <see cref="ActivateWorksheetResult"/>. Handles errors when available.
        /// </returns>
        /// <exception cref="ParameterValidationException">Provided <paramref name="worksheetName"/> is not valid.</exception>
        public ActivateWorksheetResult Invoke(string worksheetName, ActivateWorksheetOptions options = null)
        {
            // The worksheet name is not checked here. The spreadsheet handler validates it and
            // decides what a null options object means.
            return _spreadsheetHandler.ActivateWorksheet(worksheetName, options);
        }
    }
}
