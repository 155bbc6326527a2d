/*
 * Exposes the spreadsheet handler's sheet listing for the active workbook as a primitive named by
 * Name, which forwards each Invoke call unchanged to the handler given at construction.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{   
    public class GetActiveWorkbookSheetsInfoPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getActiveWorkbookSheetsInfo";

        /// <summary>
        /// Null options are passed through as is, so the handler alone decides what a missing
        /// options object means.
        /// </summary>
        public List<SheetInfo> Invoke(SheetInfoOptions options = null)
        {
            return _spreadsheetHandler.GetActiveWorkbookSheetsInfo(options);
        }

        public GetActiveWorkbookSheetsInfoPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Rejecting null here lets Invoke use the field without a check of its own.
            if (spreadsheetHandler == null)
                throw new ArgumentNullException(nameof(spreadsheetHandler));
            _spreadsheetHandler = spreadsheetHandler;
        }
    }
}
