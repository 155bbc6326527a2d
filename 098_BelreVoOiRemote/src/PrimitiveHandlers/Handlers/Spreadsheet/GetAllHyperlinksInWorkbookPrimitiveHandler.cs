/*
 * Lists hyperlinks for a workbook by forwarding the optional workbook name to the spreadsheet
 * handler and returning its HyperlinkInfo array directly.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetAllHyperlinksInWorkbookPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getAllHyperlinksInWorkbook";

        public GetAllHyperlinksInWorkbookPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// When called without a name, null is what reaches the handler, because no check or
        /// default is applied here.
        /// </summary>
        public HyperlinkInfo[] Invoke(string workbookName = null)
        {
            return _spreadsheetHandler.GetAllHyperlinksInWorkbook(workbookName);
        }
    }
}
