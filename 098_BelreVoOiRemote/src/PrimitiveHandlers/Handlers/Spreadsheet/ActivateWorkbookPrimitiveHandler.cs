/*
 * Exposes workbook activation as a named primitive. A missing or blank workbook name is rejected
 * with ArgumentNullPrimitiveException; any other name goes to the injected spreadsheet handler,
 * and its ActivateWorkbookResult is returned unchanged.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    
    public class ActivateWorkbookPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        public string Name => "spreadsheet.activateWorkbook";

        public ActivateWorkbookPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }
        
        public ActivateWorkbookResult Invoke(string workbookName)
        {
            // IsNullOrWhiteSpace means null, "" and "   " all fail here, so the handler never sees
            // a blank workbook name.
            if (string.IsNullOrWhiteSpace(workbookName))
            {
                throw new ArgumentNullPrimitiveException(nameof(workbookName));
            }
            return _spreadsheetHandler.ActivateWorkbook(workbookName);
        }
    }
}
