/*
 * Runs the spreadsheet.search primitive: it rejects a blank search term, then forwards the term
 * and optional search options to the spreadsheet handler and returns its result.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class SearchPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.search";

        public SearchPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public SearchResult Invoke(string searchTerm, SearchOptions options = null)
        {
            // Null, empty and whitespace-only terms such as "  " all throw
            // ArgumentNullPrimitiveException here, even though the last two are not null, and the
            // handler is never called for them.
            if (string.IsNullOrWhiteSpace(searchTerm))
                throw new ArgumentNullPrimitiveException(nameof(searchTerm));

            return _spreadsheetHandler.Search(searchTerm, options);
        }
    }
}
