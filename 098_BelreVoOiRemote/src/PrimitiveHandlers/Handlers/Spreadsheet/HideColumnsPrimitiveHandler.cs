/*
 * Internal primitive that hides the columns covered by a range address through the spreadsheet
 * handler, returning its HideColumnsResult.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class HideColumnsPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.hideColumns";

        public HideColumnsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// The range is passed through unchecked, so a null address reaches the handler as null and
        /// any error comes from there.
        /// </summary>
        public HideColumnsResult Invoke(RangeReferenceAddress range)
        {
            return _spreadsheetHandler.HideColumns(range);
        }
    }
}
