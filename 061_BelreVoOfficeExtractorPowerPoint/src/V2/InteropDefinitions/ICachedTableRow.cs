/*
 * Exposes a table Row through Element, mirroring the column interface. It gives height and cell
 * count, returns cells by index, links to the parent table and gives the row's own index.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTableRow {
    Row Element { get; }
    bool TryGetHeight(out float? value);
    float? Height { get; }
    bool TryGetCellsCount(out int? value);
    int? CellsCount { get; }
    bool TryGetCells(int index, out ICachedTableCell value);
    ICachedTable ParentTable { get; }
    int? Index { get; }
}
