using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetWorkbookConnectionsPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name { get; } = "spreadsheet.getWorkbookConnections";

        public GetWorkbookConnectionsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets workbook connections using passed in workbookName
        /// </summary>
        /// <param name="workbookName">workbook name to get connections from (current workbook is used if null)</param>
        /// <returns><see cref="ExcelWorkbookConnection"/></returns>
        public ExcelWorkbookConnection[] Invoke(string workbookName = null)
        {
            // A null workbookName is forwarded unchanged; per the documentation above, it then
            // selects the current workbook.
            return _spreadsheetHandler.GetWorkbookConnections(workbookName);
        }
    }
}
