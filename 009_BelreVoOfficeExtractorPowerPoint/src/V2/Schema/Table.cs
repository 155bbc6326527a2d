/*
 * A table: background, style, title, first/last row and column flags, banding flags, and lists of
 * rows and columns. ParentShape links back to a Shape, whose Table property can hold this table,
 * so the graph can loop.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using wappEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System.Collections.Generic;

    public class Table
    {
        public TableBackground Background { get; set; }
        public bool? FirstCol { get; set; }
        public bool? FirstRow { get; set; }
        public bool? HorizBanding { get; set; }
        public bool? LastCol { get; set; }
        public bool? LastRow { get; set; }
        public IList<TableColumn> Columns { get; set; }
        public IList<TableRow> Rows { get; set; }
        public TableStyle Style { get; set; }
        public string Title { get; set; }
        public bool? VertBanding { get; set; }
        public Shape ParentShape { get; set; }
    }
}
