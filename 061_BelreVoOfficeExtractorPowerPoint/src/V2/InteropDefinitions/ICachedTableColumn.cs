/*
 * Exposes a table Column through Element. It gives the width and cell count as TryGet and nullable
 * pairs, and returns cells by index as wrappers, with links to the parent table and the column's
 * own index.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTableColumn {
    Column Element { get; }
    bool TryGetWidth(out float? value);
    float? Width { get; }
    bool TryGetCellsCount(out int? value);
    int? CellsCount { get; }
    bool TryGetCells(int index, out ICachedTableCell value);
    ICachedTable ParentTable { get; }
    int? Index { get; }
}
