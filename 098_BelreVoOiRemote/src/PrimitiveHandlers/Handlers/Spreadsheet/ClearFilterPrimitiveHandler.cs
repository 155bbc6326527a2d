/*
 * Exposes clearing a filter on a spreadsheet range as the primitive spreadsheet.clearFilter. It
 * passes the address and the optional options, which may be null, straight to the spreadsheet
 * handler and returns its result. The class is internal, so only this assembly can construct it.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class ClearFilterPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.clearFilter";

        public ClearFilterPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public ClearFilterResult Invoke(RangeReferenceAddress address, ClearFilterOptions options = null)
        {
            return _spreadsheetHandler.ClearFilter(address, options);
        }
    }
}
