/*
 * Closes an undo capture through the spreadsheet handler and returns its EndUndoResult. The call
 * takes no arguments, so which capture it ends is left to the handler's own state.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for capturing range value(s) or cell formatting changes. 
    /// </summary>
    public class EndUndoPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.experimental.endUndo";

        public EndUndoPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// With no parameters, nothing is validated here, and any failure comes from the handler.
        /// </summary>
        public EndUndoResult Invoke()
        {
            return _spreadsheetHandler.EndUndo();
        }
    }
}
