/*
 * Removes hyperlinks selected by the given options through the spreadsheet handler. The call
 * returns nothing, so the caller gets no count or result back from this primitive.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class RemoveMatchingHyperlinksPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name { get; } = "spreadsheet.removeMatchingHyperlinks";

        public RemoveMatchingHyperlinksPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Null options are forwarded as null rather than replaced with defaults, leaving their
        /// meaning to the handler.
        /// </summary>
        public void Invoke(RemoveMatchingHyperlinksOptions options = null)
        {
            _spreadsheetHandler.RemoveMatchingHyperlinks(options);
        }
    }
}
