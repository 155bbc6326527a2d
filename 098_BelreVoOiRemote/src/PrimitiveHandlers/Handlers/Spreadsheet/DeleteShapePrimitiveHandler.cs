using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes the spreadsheet.deleteShape command to the web client. Every call goes straight to
    /// the spreadsheet handler, and this class adds no checks of its own.
    /// </summary>
    internal class DeleteShapePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.deleteShape";

        public DeleteShapePrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // A null handler fails here at construction time, so Invoke can dereference the field
            // without checking it.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.DeleteShape"/> method. Handles errors when available
        /// and returns the full result.
        /// </summary>
        /// <param name="shapeRef">A reference to a shape.</param>
        /// <returns>
        /// A <see cref="DeleteShapeResult"/>. Handles errors when available.
        /// </returns>
        public DeleteShapeResult Invoke(ShapeRef shapeRef)
        {
            // The shape reference is passed on unchecked, so any null or unknown shape is left to
            // the spreadsheet handler to deal with.
            return _spreadsheetHandler.DeleteShape(shapeRef);
        }
    }
}
