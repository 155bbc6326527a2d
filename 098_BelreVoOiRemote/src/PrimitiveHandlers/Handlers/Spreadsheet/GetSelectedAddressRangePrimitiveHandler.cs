/*
 * Reports the current selection as a RangeReferenceAddress by delegating to the spreadsheet
 * handler with no arguments. Nothing is transformed or checked on the way back.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class GetSelectedAddressRangePrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getSelectedAddressRange";

        public GetSelectedAddressRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Throwing here means every later Invoke can use the handler without a null check, for
            // the whole life of the instance.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets selected range address
        /// </summary>
        /// <returns><see cref="RangeReferenceAddress"/></returns>
        public RangeReferenceAddress Invoke()
        {
            return _spreadsheetHandler.GetSelectedAddressRange();
        }
    }
}
