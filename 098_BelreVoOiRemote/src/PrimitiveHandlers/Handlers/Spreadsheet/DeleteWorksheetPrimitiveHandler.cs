/*
 * Internal primitive that deletes a worksheet by name through the spreadsheet handler. It adds no
 * validation, so a null or blank worksheetName and null options go straight to the handler.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class DeleteWorksheetPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <summary>
        /// The property is set once at construction, so every call on this instance sees the same
        /// primitive name.
        /// </summary>
        public string Name { get; } = "spreadsheet.deleteWorksheet";

        public DeleteWorksheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public DeleteWorksheetResult Invoke(string worksheetName, DeleteWorksheetOptions options = null)
        {
            return _spreadsheetHandler.DeleteWorksheet(worksheetName, options);
        }
    }
}
