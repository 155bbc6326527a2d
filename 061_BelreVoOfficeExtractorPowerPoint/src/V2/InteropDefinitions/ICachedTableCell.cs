/*
 * Exposes one table Cell through Element. It gives the shape that holds the cell's content, its
 * border wrappers, links back to the parent row and column, and the cell's row and column indexes
 * as nullable ints.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTableCell {
    Cell Element { get; }
    bool TryGetShape(out Shape value);
    ICachedShape Shape { get; }
    IReadOnlyList<ICachedCellBorder> Borders { get; }
    ICachedTableRow ParentRow { get; }
    ICachedTableColumn ParentColumn { get; }
    int? RowIndex { get; }
    int? ColumnIndex { get; }
}
