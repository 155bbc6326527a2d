using System.Collections.Generic;
using BelreVo.Utilities.Office.Finster.Interfaces;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A table's content and layout. StructureOps, StyleUpdates, StyleSettingsUpdate and TextUpdates each run their operation when set.
    /// </summary>
    internal class TableData : IFinsterOperationContainer
    {
        public int? RowCount { get; set; }
        public int? ColumnCount { get; set; }

        /// <summary>
        /// Cell texts by row, then column; a null row or cell leaves that cell as it is.
        /// </summary>
        public string[][] Rows { get; set; }

        public float[] RowHeights { get; set; }
        public float[] ColumnWidths { get; set; }
        public TablePolicies Policies { get; set; }

        public List<TableStructureOp> StructureOps { get; set; }
        public List<TableStyleUpdate> StyleUpdates { get; set; }
        public TableStyleSettings StyleSettingsUpdate { get; set; }
        public List<TableTextUpdate> TextUpdates { get; set; }
    }
}
