/*
 * Passes a freeze-pane mode and optional settings to the spreadsheet handler's SetFreezePanes and
 * returns its result, under a primitive name with the experimental prefix.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class FreezeUnfreezePanesPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.experimental.freezeUnfreezePanes";

        public FreezeUnfreezePanesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler =
                spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// The mode is a required value-type argument, while options may be null and are forwarded
        /// as null.
        /// </summary>
        public FreezeUnfreezePanesResult Invoke(FreezePaneMode freezePaneMode, FreezeUnfreezePanesOptions options = null)
        {
            return _spreadsheetHandler.SetFreezePanes(freezePaneMode, options);
        }
    }
}
