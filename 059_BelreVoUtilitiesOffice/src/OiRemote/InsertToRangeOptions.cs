using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Parameters to pass into <see cref="IExcelController{T}.InsertToRange(List{FormulaCell}, InsertToRangeOptions)"/>.
    /// </summary>
    public sealed class InsertToRangeOptions
    {
        /// <summary>
        /// The native undo information for "undoing" such post action.
        /// </summary>
        public PrimitivesUndoInfo UndoInfo { get; set; }
        /// <summary>
        /// The Upper left cell of the New formula Range. If left blank in <see cref="IExcelController{T}.InsertToRange(List{FormulaCell}, InsertToRangeOptions)"/> then the currently selected cell (i.e. ActiveCell) will determine where to insert the formulas.
        /// Example values are "C1", "A1", "A30".
        /// </summary>
        public string DestinationCell { get; set; } = "";
        /// <summary>
        /// Whether to select the newly inserted formula range after insertion or not; defaults to <c>true</c>.
        /// If set to <c>false</c>, the currently selected range before insertion will remain selected after insertion.
        /// </summary>
        public bool SelectRange { get; set; } = true;
        /// <summary>
        /// If set to <c>true</c>, show alerts after inserting a formula with overwritten range cell contents; defaults to <c>true</c>.
        /// If set to <c>false</c>, alerts of overwritten cell contents in the updated range are suppressed.
        /// </summary>
        public bool DisplayAlerts { get; set; } = true;
        /// <summary>
        /// If <c>true</c>, refreshes the entire workbook instead of just refreshing the updated range. Defaults to <c>false</c>.
        /// If true, this may fix undesired behavior in other cells when updating a cell.
        /// </summary>
        public bool Refresh { get; set; }
    }
}
