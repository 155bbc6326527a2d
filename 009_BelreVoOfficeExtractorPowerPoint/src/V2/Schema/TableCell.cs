/*
 * One table cell: row and column index, the cell's shape, its borders, and back-links to a
 * TableRow and a TableColumn.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using System.Collections.Generic;

    public class TableCell
    {
        public int? RowIndex { get; set; }
        public int? ColumnIndex { get; set; }
        public Shape Shape { get; set; }
        public IList<CellBorder> Borders { get; set; }
        public TableRow ParentRow { get; set; }
        public TableColumn ParentColumn { get; set; }
    }
}
