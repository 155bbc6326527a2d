using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class MoveRangePrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.moveRange";
        
        public MoveRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Moves a source range to the destination
        /// </summary>
        /// <returns> <see cref="MoveRangeResult"/> </returns>
        /// <param name="source">Source, or current, cell(s) <see cref="RangeReferenceAddress"/></param>
        /// <param name="destination">Desination cell(s) to move to <see cref="RangeReferenceAddress"/></param>
        /// <param name="options">Optional parameters</param>
        public MoveRangeResult Invoke(RangeReferenceAddress source, RangeReferenceAddress destination, MoveRangeOptions options = null)
        {
            // Source and destination are not checked here; null or overlapping addresses are
            // handled by the spreadsheet handler.
            return _spreadsheetHandler.MoveRange(source, destination, options);
        }
    }
}
