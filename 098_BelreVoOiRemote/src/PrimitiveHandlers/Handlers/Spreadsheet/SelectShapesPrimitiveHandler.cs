using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Set once in the constructor and never null afterwards.
    /// </summary>
    internal class SelectShapesPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.selectShapes";

        /// <summary>
        /// Initializes a new instance of the <see cref="SelectShapesPrimitiveHandler"/>.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public SelectShapesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.SelectShapes"/> method. Handles errors when available
        /// and returns the full result.
        /// </summary>
        /// <returns>
        /// A <see cref="SelectShapesResult"/>. Handles errors when available.
        /// </returns>
        /// <exception cref="ParameterValidationException">Provided <paramref name="input"/> is not valid.</exception>
        public SelectShapesResult Invoke(SelectShapesInput input)
        {
            // The input object is not checked here. The spreadsheet handler is the one that
            // rejects invalid input.
            return _spreadsheetHandler.SelectShapes(input);
        }
    }
}
