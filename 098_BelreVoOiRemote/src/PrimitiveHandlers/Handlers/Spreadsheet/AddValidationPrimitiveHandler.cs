/*
 * Maps the spreadsheet.addValidation primitive onto the spreadsheet handler, forwarding the target
 * range and validation options as given and returning the handler's result unchanged.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class AddValidationPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.addValidation";

        public AddValidationPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Neither argument is checked for null here, so any handling of a missing address or
        /// missing validation options is left to the spreadsheet handler.
        /// </summary>
        public AddValidationResult Invoke(RangeReferenceAddress address, ValidationOptions validation)
        {
            return _spreadsheetHandler.AddValidation(address, validation);
        }
    }
}
