/*
 * Binds the primitive name "spreadsheet.deleteRange" to the spreadsheet handler's DeleteRange,
 * passing the range and optional shift through without any checks of its own.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class DeleteRangePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.deleteRange";

        public DeleteRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// A null shift is forwarded as null rather than replaced with a default, so the handler
        /// decides the direction.
        /// </summary>
        public DeleteRangeResult Invoke(RangeReferenceAddress range, DeleteRangeShiftOption? shift = null)
        {
            return _spreadsheetHandler.DeleteRange(range, shift);
        }
    }
}
