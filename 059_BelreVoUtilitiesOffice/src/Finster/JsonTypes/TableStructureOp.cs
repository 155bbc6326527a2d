namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// Adds or deletes rows and columns, or merges, splits or resizes cell spans.
    /// </summary>
    internal class TableStructureOp
    {
        internal enum OpEnum
        {
            addRow,
            deleteRow,
            addColumn,
            deleteColumn,
            mergeCells,
            splitCells,
            resizeCellSpan
        }

        public OpEnum Op { get; set; }

        /// <summary>
        /// Zero-based row or column of an add or delete, and how many.
        /// </summary>
        public int? Index { get; set; }
        public int? Count { get; set; }

        /// <summary>
        /// Zero-based first cell and size of a cell span.
        /// </summary>
        public int? RowIndex { get; set; }
        public int? ColumnIndex { get; set; }
        public int? RowCount { get; set; }
        public int? ColumnCount { get; set; }
    }
}
