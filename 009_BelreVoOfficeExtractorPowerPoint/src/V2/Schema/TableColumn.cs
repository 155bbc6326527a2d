/*
 * A table column with index, width, cells and table back-link; CellsCount is stored apart from
 * Cells.Count.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using System.Collections.Generic;

    public class TableColumn
    {
        public int? Index { get; set; }
        public int? CellsCount { get; set; }
        public float? Width { get; set; }
        public IList<TableCell> Cells { get; set; }
        public Table ParentTable { get; set; }
    }
}
