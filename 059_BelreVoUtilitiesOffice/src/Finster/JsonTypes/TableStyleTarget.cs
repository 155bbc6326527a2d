namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// The cells of a style update: all, a row or column by index, a cell, or a range; indices are zero-based.
    /// </summary>
    internal class TableStyleTarget
    {
        internal enum TypeEnum
        {
            all,
            row,
            column,
            cell,
            range
        }

        public TypeEnum Type { get; set; }
        public int? Index { get; set; }
        public int? Row { get; set; }
        public int? Col { get; set; }
        public int? StartRow { get; set; }
        public int? StartCol { get; set; }
        public int? RowCount { get; set; }
        public int? ColCount { get; set; }
    }
}
