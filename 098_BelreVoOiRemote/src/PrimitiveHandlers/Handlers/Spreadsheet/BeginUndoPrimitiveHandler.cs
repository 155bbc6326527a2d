using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for capturing range value(s) or cell formatting changes. 
    /// </summary>
    public class BeginUndoPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// The command is experimental and is meant to be paired with
        /// spreadsheet.experimental.endUndo, which takes no arguments and closes whatever this call
        /// started.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.experimental.beginUndo";

        public BeginUndoPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Begins capturing changes to the given range so that they can be undone.
        /// </summary>
        /// <returns> <see cref="BeginUndoResult"/> </returns>
        /// <param name="captureRange"> The range whose changes are captured. </param>
        /// <param name="displayName">
        /// <see cref="string"/> The name that is displayed in the Edit menu (next to the Undo command).
        /// </param>
        /// <param name="options"> optional parameters <see cref="BeginUndoOptions"/></param>
        /// <exception cref="InvalidPrimitiveOptionsArgumentException"></exception>
        public BeginUndoResult Invoke(
            RangeReferenceAddress captureRange,
            string displayName,
            BeginUndoOptions options = null
        )
        {
            // No argument checks happen here; the documented
            // InvalidPrimitiveOptionsArgumentException can only come from the spreadsheet handler,
            // since this method throws nothing itself.
            return _spreadsheetHandler.BeginUndo(captureRange, displayName, options);
        }
    }
}
