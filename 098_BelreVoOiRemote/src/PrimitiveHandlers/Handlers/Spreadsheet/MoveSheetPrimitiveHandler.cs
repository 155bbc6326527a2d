using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Registered under spreadsheet.experimental.moveSheet, and that exact string is the name
    /// clients must use.
    /// </summary>
    public class MoveSheetPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.moveSheet";

        /// <summary>
        /// Initializes a new instance of the <see cref="MoveSheetPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public MoveSheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.MoveSheet"/> method.
        /// </summary>
        /// <param name="newIndex">The new index of the sheet.</param>
        /// <param name="options">Options.</param>
        /// <returns><see cref="MoveSheetResult"/></returns>
        public MoveSheetResult Invoke(int newIndex, MoveSheetOptions options = null)
        {
            // The index is not range-checked here, so negative or too-large values reach the
            // spreadsheet handler unchanged.
            return _spreadsheetHandler.MoveSheet(newIndex, options);
        }
    }
}
