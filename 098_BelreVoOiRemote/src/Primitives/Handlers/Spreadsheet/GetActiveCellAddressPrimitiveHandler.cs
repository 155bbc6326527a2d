/*
 * Exposes the spreadsheet's active-cell address as the primitive
 * "spreadsheet.getActiveCellAddress": Invoke takes no arguments and returns the string the
 * injected spreadsheet handler reports.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.Primitives.Handlers.Spreadsheet
{
    /// <summary>
    /// Gets the address of the currently active cell.
    /// </summary>
    public class GetActiveCellAddressPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getActiveCellAddress";

        public GetActiveCellAddressPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Rejecting null here means Invoke can call the handler without a check of its own.
            _spreadsheetHandler = spreadsheetHandler
                                  ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Invoke()
        {
            return _spreadsheetHandler.GetActiveCellAddress();
        }
    }
}
