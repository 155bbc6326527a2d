/*
 * A table row with index, height, cells and table back-link; CellsCount is stored apart from
 * Cells.Count.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using System.Collections.Generic;

    public class TableRow
    {
        public int? Index { get; set; }
        public IList<TableCell> Cells { get; set; }
        public int? CellsCount { get; set; }
        public float? Height { get; set; }
        public Table ParentTable { get; set; }
    }
}
