/*
 * Converts a PowerPoint interop table into the core schema Table, reading each COM property
 * through ComSafeAccessor and treating a null result as a missing value. Extract fills the
 * table-level flags and style, then the background if the filter allows, then calls PopulateRows
 * and PopulateColumns. These clamp the optional 0-based filter range to the table size and convert
 * it to the 1-based indices that the interop collections use. Each row is built by
 * ExtractTableRow, which asks the range which cells to keep and hands them to ExtractTableCell,
 * where the cell filter gates the shape and borders. A null filter at any level means everything
 * at that level is extracted.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class TableExtractor
    {
        /// <summary>
        /// Returns null for a null table. The slide master is passed down to the cell shapes.
        /// </summary>
        public static Core.Schema.Table Extract(
            Microsoft.Office.Interop.PowerPoint.Table interopTable,
            Microsoft.Office.Interop.PowerPoint.Master slideMaster,
            TableContentFilterOptions tableFilter = null)
        {
            if (interopTable == null)
            {
                return null;
            }

            var table = new Core.Schema.Table
            {
                FirstCol = ComSafeAccessor.TryGetAsNullable(() => interopTable.FirstCol),
                FirstRow = ComSafeAccessor.TryGetAsNullable(() => interopTable.FirstRow),
                HorizBanding = ComSafeAccessor.TryGetAsNullable(() => interopTable.HorizBanding),
                LastCol = ComSafeAccessor.TryGetAsNullable(() => interopTable.LastCol),
                LastRow = ComSafeAccessor.TryGetAsNullable(() => interopTable.LastRow),
                Style = ExtractTableStyle(interopTable),
                Title = ComSafeAccessor.TryGet(() => interopTable.Title),
                VertBanding = ComSafeAccessor.TryGetAsNullable(() => interopTable.VertBanding)
            };

            // The background is only read from COM when the filter asks for it, so an excluded
            // background costs no interop call and stays null.
            if (ShouldExtract(tableFilter, TablePropertyFilterType.Background))
            {
                var interopBackground = ComSafeAccessor.TryGet(() => interopTable.Background);
                table.Background = ExtractTableBackground(interopBackground);
            }

            PopulateRows(table, interopTable, slideMaster, tableFilter);
            PopulateColumns(table, interopTable, tableFilter);

            return table;
        }

        private static void PopulateRows(Core.Schema.Table table, Microsoft.Office.Interop.PowerPoint.Table interopTable, Microsoft.Office.Interop.PowerPoint.Master slideMaster, TableContentFilterOptions tableFilter)
        {
            var totalRows = ComSafeAccessor.TryGetAsNullable(() => interopTable.Rows.Count);
            // An unreadable or zero row count leaves table.Rows null. A range that selects nothing
            // still yields an empty list, because the list is created before the range check.
            if (totalRows == null || totalRows == 0)
            {
                return;
            }

            table.Rows = new List<TableRow>();

            // Get actual filtered range
            int startRowIndex = Math.Max(tableFilter?.Range?.StartRowIndex ?? 0, 0);
            // Filter indices are 0-based and clamped to the table. With 5 rows and a range of
            // 1..10, start stays 1 and end becomes min(10, 4) = 4. A negative start becomes 0, and
            // with no range the whole span 0..4 is used.
            int endRowIndex = Math.Min(tableFilter?.Range?.EndRowIndex ?? totalRows.Value - 1, totalRows.Value - 1);
            // An inverted or out-of-bounds range, such as a start of 7 on 5 rows, leaves Rows
            // empty and the table's start and end indices unset.
            if (startRowIndex > endRowIndex)
            {
                return;
            }

            // The recorded indices are the clamped ones, so they describe what was actually
            // extracted rather than what was requested.
            if (tableFilter?.Range != null)
            {
                table.StartRowIndex = startRowIndex;
                table.EndRowIndex = endRowIndex;
            }

            for (int i = startRowIndex; i <= endRowIndex; i++)
            {
                // i + 1 gives the interop's 1-based row number. A row that can't be read comes
                // back null and is still added, so list positions keep matching the range.
                var row = ExtractTableRow(interopTable, i + 1, totalRows.Value, slideMaster, tableFilter);
                table.Rows.Add(row);
            }
        }

        private static void PopulateColumns(Core.Schema.Table table, Microsoft.Office.Interop.PowerPoint.Table interopTable, TableContentFilterOptions tableFilter)
        {
            var totalCols = ComSafeAccessor.TryGetAsNullable(() => interopTable.Columns.Count);
            if (totalCols == null || totalCols == 0)
            {
                return;
            }

            table.Columns = new List<TableColumn>();

            // Get actual filtered range
            int startColIndex = Math.Max(tableFilter?.Range?.StartColumnIndex ?? 0, 0);
            // Columns use the same 0-based clamping as rows, for example a range of 2..9 on 4
            // columns gives 2..3.
            int endColIndex = Math.Min(tableFilter?.Range?.EndColumnIndex ?? totalCols.Value - 1, totalCols.Value - 1);
            if (startColIndex > endColIndex)
            {
                return;
            }

            if (tableFilter?.Range != null)
            {
                table.StartColumnIndex = startColIndex;
                table.EndColumnIndex = endColIndex;
            }

            for (int i = startColIndex; i <= endColIndex; i++)
            {
                int colIndex = i + 1;
                var interopCol = ComSafeAccessor.TryGet(() => interopTable.Columns[colIndex]);

                // A column that can't be read is kept as a null entry so positions stay aligned
                // with the range.
                table.Columns.Add(interopCol == null ? null : new TableColumn
                {
                    Width = ComSafeAccessor.TryGetAsNullable(() => interopCol.Width)
                });
            }
        }

        private static Core.Schema.TableBackground ExtractTableBackground(Microsoft.Office.Interop.PowerPoint.TableBackground interopBackground)
        {
            if (interopBackground == null)
            {
                return null;
            }

            // The same background object is handed to all four format extractors.
            return new Core.Schema.TableBackground
            {
                Fill = FillFormatExtractor.Extract(interopBackground),
                Picture = PictureFormatExtractor.Extract(interopBackground),
                Reflection = ReflectionExtractor.Extract(interopBackground),
                Shadow = ShadowExtractor.Extract(interopBackground),
            };
        }

        private static Core.Schema.TableStyle ExtractTableStyle(Microsoft.Office.Interop.PowerPoint.Table interopTable)
        {
            var interopStyle = ComSafeAccessor.TryGet(() => interopTable.Style);
            if (interopStyle == null)
            {
                return null;
            }

            return new Core.Schema.TableStyle
            {
                Id = ComSafeAccessor.TryGet(() => interopStyle.Id),
                Name = ComSafeAccessor.TryGet(() => interopStyle.Name)
            };
        }

        /// <summary>
        /// rowIndex is 1-based. totalRows is passed through so the range can judge each cell
        /// against the full table size.
        /// </summary>
        private static TableRow ExtractTableRow(Microsoft.Office.Interop.PowerPoint.Table interopTable, int rowIndex, int totalRows, Microsoft.Office.Interop.PowerPoint.Master slideMaster, TableContentFilterOptions tableFilter)
        {
            var interopRow = ComSafeAccessor.TryGet(() => interopTable.Rows[rowIndex]);
            if (interopRow == null)
            {
                return null;
            }

            int colIndex;
            int absRowIndex = rowIndex - 1;

            var row = new TableRow
            {
                Height = ComSafeAccessor.TryGetAsNullable(() => interopRow.Height)
            };

            // The column count is read again for each row. If it is unreadable or zero, Cells
            // stays null.
            var totalCols = ComSafeAccessor.TryGetAsNullable(() => interopTable.Columns.Count);
            if (totalCols != null && totalCols > 0)
            {
                row.Cells = new List<TableCell>();
                for (colIndex = 1; colIndex <= (int)totalCols; colIndex++)
                {
                    int absColIndex = colIndex - 1;
                    TableCell cell;
                    // Unlike rows and columns, cells are not kept by position. Only cells the
                    // range accepts are added, so with a filter Cells can be shorter than the
                    // column count and a list index need not equal the column. Without a range
                    // every cell is kept.
                    if (tableFilter?.Range?.ContainsCell(absRowIndex, absColIndex, totalRows, (int)totalCols) ?? true)
                    {
                        // A cell that can't be read arrives here as null and is still added.
                        cell = ExtractTableCell(interopTable, rowIndex, colIndex, slideMaster, tableFilter);
                        row.Cells.Add(cell);
                    }
                }
            }

            return row;
        }

        private static TableCell ExtractTableCell(Microsoft.Office.Interop.PowerPoint.Table interopTable, int rowIndex, int colIndex, Microsoft.Office.Interop.PowerPoint.Master slideMaster, TableContentFilterOptions tableFilter)
        {
            // A null return means the interop cell couldn't be obtained. This differs from the
            // empty TableCell returned when the filter excludes cell content.
            var interopCell = ComSafeAccessor.TryGet(() => interopTable.Cell(rowIndex, colIndex));
            if (interopCell == null)
            {
                return null;
            }

            var cell = new TableCell();

            // When the Cell property is filtered out, an empty TableCell is still returned, so the
            // row keeps an entry for that position.
            if (!ShouldExtract(tableFilter, TablePropertyFilterType.Cell))
            {
                return cell;
            }

            // A missing cell filter makes ShouldExtractCell return true, so both shape and borders
            // are extracted.
            var cellFilter = tableFilter?.Cell;

            if (ShouldExtractCell(cellFilter, TableCellPropertyFilterType.Shape))
            {
                var interopShape = ComSafeAccessor.TryGet(() => interopCell.Shape);
                if (interopShape != null)
                {
                    cell.Shape = ShapeExtractor.Extract(interopShape, slideMaster, null, cellFilter?.CellShapeFilter, true);
                }
            }

            if (ShouldExtractCell(cellFilter, TableCellPropertyFilterType.Borders))
            {
                var borders = ExtractCellBorders(interopCell);
                // The dictionary may be empty when no border could be read, and an empty one is
                // still assigned.
                if (borders != null)
                {
                    cell.Borders = borders;
                }
            }

            return cell;
        }
        
        /// <summary>
        /// A null filter means include. Only a filter that is present can exclude a property.
        /// </summary>
        private static bool ShouldExtract(TableContentFilterOptions tableFilter, TablePropertyFilterType property) => tableFilter?.ShouldExtract(property) ?? true;
        private static bool ShouldExtractCell(TableCellFilterOptions cellFilter, TableCellPropertyFilterType property) => cellFilter?.ShouldExtract(property) ?? true;

        private static IDictionary<CellBorderType, Core.Schema.LineFormat> ExtractCellBorders(Cell interopCell)
        {
            var interopBorders = ComSafeAccessor.TryGet(() => interopCell.Borders);
            if (interopBorders == null)
            {
                return null;
            }

            var borders = new Dictionary<CellBorderType, Core.Schema.LineFormat>();

            // Every PpBorderType value is tried. Values for which the converter yields no core
            // type are skipped, so the result holds only border types the core schema can name,
            // keyed by that core type.
            foreach (PpBorderType interopBorderType in Enum.GetValues(typeof(PpBorderType)))
            {
                var coreCellBorderType = ComSafeAccessor.TryGetAsNullable(() => LineEnumConverter.ConvertCellBorderType(interopBorderType));
                if (coreCellBorderType != null)
                {
                    var interopLineFormat = ComSafeAccessor.TryGet(() => interopCell.Borders[interopBorderType]);
                    if (interopLineFormat != null)
                    {
                        borders.Add((CellBorderType)coreCellBorderType, LineFormatExtractor.Extract(interopLineFormat));
                    }
                }
            }

            return borders;
        }
    }
}
