/*
 * Serves the spreadsheet.getFilter primitive by forwarding the given range address to the
 * spreadsheet handler and returning the filter result it produces, with no checks or changes in
 * between.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class GetFilterPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getFilter";

        public GetFilterPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // The constructor throws on a null handler, which is the only guarantee Invoke relies
            // on.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public GetFilterResult Invoke(RangeReferenceAddress address)
        {
            return _spreadsheetHandler.GetFilter(address);
        }
    }
}
