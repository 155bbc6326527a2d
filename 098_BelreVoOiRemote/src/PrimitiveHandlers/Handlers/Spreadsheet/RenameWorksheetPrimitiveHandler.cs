/*
 * Implements the spreadsheet.renameWorksheet primitive by passing the current name, the new name
 * and optional rename options to the spreadsheet handler and returning its result.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class RenameWorksheetPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name { get; } = "spreadsheet.renameWorksheet";

        public RenameWorksheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Neither name is checked for null or empty here, so any checking of empty or duplicate
        /// worksheet names is left to the handler.
        /// </summary>
        public RenameWorksheetResult Invoke(string currentWorksheetName, string newWorksheetName, RenameWorksheetOptions options = null)
        {
            return _spreadsheetHandler.RenameWorksheet(currentWorksheetName, newWorksheetName, options);
        }
    }
}
