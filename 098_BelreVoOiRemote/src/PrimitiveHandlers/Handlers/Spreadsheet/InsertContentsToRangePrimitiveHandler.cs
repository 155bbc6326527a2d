using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// PrimitiveHandler for inserting a list of <see cref="FormulaCell"/>s to a worksheet range.
    /// </summary>
    public class InsertContentsToRangePrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.insertContentsToRange";

        public InsertContentsToRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Inserts a list of FormulaCells at the given range.
        /// </summary>
        /// <param name="data"><see cref="IList<FormulaCell>"/>, the data needed to be inserted.</param>
        /// <param name="options"><see cref="InsertToRangeOptions"/>, optional parameters for the insert that will be applied to all
        /// FormulaCells.</param>
        public void Invoke(IList<FormulaCell> data, InsertToRangeOptions options = null)
        {
            // Null options are replaced with a default instance here, so the spreadsheet handler
            // never receives null options; data itself is not checked.
            _spreadsheetHandler.InsertContentsToRange(data, options ?? new InsertToRangeOptions());
        }
    }
}
