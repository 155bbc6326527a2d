using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for sorting cell values in a range
    /// </summary>
    public class SortRangePrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Experimental command; order matters in sortKeys because the first key is primary and
        /// later keys only break ties.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.experimental.sortRange";

        public SortRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Sorts cell values using the given <paramref name="sortKeys"/> and <paramref name="options"/>.
        /// </summary>
        /// <returns> <see cref="SortRangeResult"/> </returns>
        /// <param name="range"> <see cref="RangeReferenceAddress"/> </param>
        /// <param name="sortKeys">
        /// One or more <see cref="SortRangeKey"/>. First object is the primary sorting key,
        /// and others are secondary sorting key(s).
        /// </param>
        /// <param name="options"> optional parameters <see cref="SortRangeOptions"/></param>
        /// <exception cref="InvalidPrimitiveOptionsArgumentException"></exception>
        public SortRangeResult Invoke(
            RangeReferenceAddress range,
            SortRangeKey[] sortKeys,
            SortRangeOptions options = null
        )
        {
            // A null or empty sortKeys array is not rejected here; any
            // InvalidPrimitiveOptionsArgumentException listed above must come from the spreadsheet
            // handler.
            return _spreadsheetHandler.SortRange(range, sortKeys, options);
        }
    }
}
