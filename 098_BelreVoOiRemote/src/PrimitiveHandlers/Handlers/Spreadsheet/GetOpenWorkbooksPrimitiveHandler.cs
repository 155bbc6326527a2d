/*
 * Returns the open workbooks as an ExcelWorkbookModel array from the injected spreadsheet handler.
 * The primitive takes no input, so it only binds the name "spreadsheet.getOpenWorkbooks" to that
 * call.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetOpenWorkbooksPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getOpenWorkbooks";

        public GetOpenWorkbooksPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // A missing handler fails here at construction with ArgumentNullException, rather than
            // on the first Invoke.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets open workbooks in Excel.
        /// </summary>
        /// <returns><see cref="ExcelWorkbookModel[]"/></returns>
        public ExcelWorkbookModel[] Invoke() {
            return _spreadsheetHandler.GetOpenWorkbooks();
        }

    }
}
