/*
 * Fetches a workbook's named objects asynchronously, handing the optional workbook name,
 * hidden-item flag and options to the spreadsheet handler and returning its task.
 */
using System;
using System.Threading.Tasks;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetWorkbookNamedObjectsPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name { get; } = "spreadsheet.getWorkbookNamedObjects";

        public GetWorkbookNamedObjectsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// The handler's task is returned as is, not awaited here. By default skipHidden is false,
        /// and workbookName and options are null.
        /// </summary>
        public Task<ExcelNamedObject[]> InvokeAsync(string workbookName = null, bool skipHidden=false, NamedObjectOptions options = null)
        {
            return _spreadsheetHandler.GetWorkbookNamedObjects(workbookName, skipHidden, options);
        }
    }
}
