/*
 * Exposes a range query as the primitive "spreadsheet.getRangeInfo": Invoke passes the range
 * address and options straight to the injected spreadsheet handler and returns its list of
 * per-cell results unchanged.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.Primitives.Handlers.Spreadsheet
{
    /// <summary>
    /// Gets information about the cells of the given range.
    /// </summary>
    public class GetRangeInfoPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getRangeInfo";

        public GetRangeInfoPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler
                                  ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Options defaults to null and that null is handed on as is, so how a missing options
        /// object is treated rests with the spreadsheet handler.
        /// </summary>
        public List<RangeInfo> Invoke(RangeReferenceAddress address, RangeInfoOptions options = null)
        {
            return _spreadsheetHandler.GetRangeInfo(address, options);
        }
    }
}
