/*
 * Exposes the spreadsheet.addFilter primitive by passing a range address and optional filter
 * options straight to the injected spreadsheet handler and returning its result unchanged, with no
 * validation of its own.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class AddFilterPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.addFilter";

        public AddFilterPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // A null handler is rejected at construction, so Invoke can call it without any
            // further check.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public AddFilterResult Invoke(RangeReferenceAddress address, AddFilterOptions options = null)
        {
            return _spreadsheetHandler.AddFilter(address, options);
        }
    }
}
