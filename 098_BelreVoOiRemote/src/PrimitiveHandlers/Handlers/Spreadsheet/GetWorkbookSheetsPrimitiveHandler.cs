using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetWorkbookSheetsPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getWorkbookSheets";

        public GetWorkbookSheetsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets collection of sheets from Excel Workbook.
        /// </summary>
        /// <param name="workbookName">specifies workbook name, default = null.</param>
        /// <param name="options">specify additional options.</param>
        /// <returns><see cref="List<Sheet>"/> (optional: only non-empty sheets)</returns>
        public List<Sheet> Invoke(string workbookName = null, SheetOptions options = null)
        {
            // Both arguments may be null; filtering such as non-empty sheets only happens when
            // options request it.
            return _spreadsheetHandler.GetWorkbookSheets(workbookName, options);
        }
    }
}
