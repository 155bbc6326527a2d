using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class AddWorkbookPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.addWorkbook";

        public AddWorkbookPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Adds a workbook without a worksheet. Critical in case the active workbook is a workbook-less apps.
        ///
        /// Does not throw any errors. If failed, no-op.
        /// </summary>
        public void Invoke()
        {
            // No result is returned, so callers cannot tell a successful add from the silent no-op
            // described above.
            _spreadsheetHandler.AddWorkbook();
        }
    }
}
