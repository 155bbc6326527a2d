/*
 * Exposes a PowerPoint Table through Element. Its flags, title and counts each come as a TryGet
 * method paired with a nullable property. The background and style are handed out raw by TryGet
 * and wrapped by their properties, and ParentShape leads back to the shape that holds the table.
 */
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTable {
    Table Element { get; }
    bool TryGetFirstCol(out bool? value);
    bool? FirstCol { get; }
    bool TryGetFirstRow(out bool? value);
    bool? FirstRow { get; }
    bool TryGetHorizBanding(out bool? value);
    bool? HorizBanding { get; }
    bool TryGetLastCol(out bool? value);
    bool? LastCol { get; }
    bool TryGetLastRow(out bool? value);
    bool? LastRow { get; }
    bool TryGetVertBanding(out bool? value);
    bool? VertBanding { get; }
    bool TryGetTitle(out string value);
    string Title { get; }
    bool TryGetBackground(out TableBackground value);
    ICachedTableBackground Background { get; }
    bool TryGetStyle(out TableStyle value);
    ICachedTableStyle Style { get; }
    bool TryGetRowsCount(out int? value);
    int? RowsCount { get; }
    /// <summary>
    /// Rows and columns are reached one index at a time rather than as lists, and the out value
    /// here is already a wrapper.
    /// </summary>
    bool TryGetRows(int index, out ICachedTableRow value);
    bool TryGetColumnsCount(out int? value);
    int? ColumnsCount { get; }
    bool TryGetColumns(int index, out ICachedTableColumn value);
    /// <summary>
    /// These two overloads differ only in whether a row wrapper or a column wrapper comes with the
    /// two indexes.
    /// </summary>
    bool TryGetCellShared(int rowIndex, int columnIndex, ICachedTableRow rowIndexCache, out ICachedTableCell value);
    bool TryGetCellShared(int rowIndex, int columnIndex, ICachedTableColumn columnIndexCache, out ICachedTableCell value);
    ICachedShape ParentShape { get; }
}
