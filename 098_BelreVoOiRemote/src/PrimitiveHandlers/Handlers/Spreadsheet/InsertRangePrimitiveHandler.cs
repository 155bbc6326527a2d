using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for inserting a range at the given row/column range.
    /// </summary>
    public class InsertRangePrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.insertRange";

        public InsertRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Inserts a new range
        /// </summary>
        /// <returns> <see cref="InsertRangeResult"/> </returns>
        /// <param name="range"> The range address to insert into. <see cref="RangeReferenceAddress"/> </param>
        /// <param name="copyOrigin"> The type of origin copy to occur. <see cref="InsertRangeCopyOriginOption"/>.  </param>
        /// <param name="shift"> The insert shift direction <see cref="InsertRangeShiftOption"/> </param>
        public InsertRangeResult Invoke(RangeReferenceAddress range, InsertRangeShiftOption? shift = null, InsertRangeCopyOriginOption? copyOrigin = null)
        {
            // Arguments are passed in a different order than declared: shift comes before
            // copyOrigin in both places, but the parameter documentation lists copyOrigin first.
            // Both may be null and are forwarded as null.
            return _spreadsheetHandler.InsertRange(range, shift, copyOrigin);
        }
    }
}
