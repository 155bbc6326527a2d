using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// A <see cref="IPrimitiveHandler"/> for spreadsheet.selectRange
    /// </summary>
    public class SelectRangePrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.selectRange";

        /// <inheritdoc cref="SelectRangePrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> is null</exception>
        public SelectRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Select the range in the current spreadsheet.
        /// If specified, the range will be selected on the specified sheet, assuming it is open.
        /// </summary>
        /// <param name="address">Range address</param>
        public void Invoke(RangeReferenceAddress address)
        {
            // The address goes through unchecked, so a null address or a sheet that is not open is
            // handled only by the spreadsheet handler.
            _spreadsheetHandler.SelectRange(address);
        }
    }
}
