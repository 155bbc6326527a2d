using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive for hiding a row or rows.
    /// </summary>
    public class HideRowsPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.hideRows";

        public HideRowsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Hides a rows using the passed in RangeReferenceAddress
        /// </summary>
        /// <param name="range"> <see cref="RangeReferenceAddress"/>, this address will determine what rows to hide.</param>
        /// <returns><see cref="HideRowsResult"/> </returns>
        public HideRowsResult Invoke(RangeReferenceAddress range)
        {
            // The range is not validated here; a null range reaches the spreadsheet handler.
            return _spreadsheetHandler.HideRows(range);
        }
    }
}
