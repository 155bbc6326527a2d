/*
 * Handles the spreadsheet.deleteValidation primitive with a single pass-through call that hands
 * the range address to the spreadsheet handler and returns its result as is.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class DeleteValidationPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.deleteValidation";

        public DeleteValidationPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// A null address is not caught here; the outcome depends entirely on what the handler does
        /// with it.
        /// </summary>
        public DeleteValidationResult Invoke(RangeReferenceAddress address)
        {
            return _spreadsheetHandler.DeleteValidation(address);
        }
    }
}
