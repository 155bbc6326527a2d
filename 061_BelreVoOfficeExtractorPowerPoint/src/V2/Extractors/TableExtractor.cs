/*
 * Builds a Table from a cached table by walking a query tree. Table-level values are copied only
 * when their query flag is exactly true. Rows, columns, cells and parent links are extracted only
 * when their sub-query is present. Row and column counts become inclusive zero-based index ranges,
 * and each axis gets one cell plan that is reused for every row or column on it. Rows, columns and
 * cells are first tested by index, then fetched, then tested by content. Parent-table, parent-row
 * and parent-column links call back into these extractors with nested queries, so the recursion is
 * as deep as the query is nested.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using System;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Extracts an Interop <see cref="InteropDefinitions.ICachedTable"/> to a <see cref="Table"/>.
    /// </summary>
    public static class TableExtractor
    {
        /// <summary>
        /// An inclusive index range along one axis. Start 0, End -1 and HasAny false mark an empty
        /// axis, so the for loops over it run zero times.
        /// </summary>
        private readonly record struct BoundedRange(int Start, int End, bool HasAny);
        
        /// <summary>
        /// Holds everything a cell loop needs, built once per rows or columns query rather than
        /// once per row or column. It carries the cell filter, the shape query with its compiled
        /// filter, the axis range to walk, which index fields to emit, and the sub-queries for the
        /// parent row, parent column and borders.
        /// </summary>
        private sealed class CellsExtractionPlan(CompiledTableCellWhere? compiledWhere, ShapesQuery? shapeQuery, CompiledShapeWhere? compiledShapeWhere, BoundedRange range, bool emitRowIndex, bool emitColumnIndex, TableRowsQuery? rowQuery, TableColumnsQuery? columnQuery, CellBordersQuery? bordersQuery)
        {
            public CompiledTableCellWhere? CompiledWhere { get; } = compiledWhere;
            public ShapesQuery? ShapeQuery { get; } = shapeQuery;
            public CompiledShapeWhere? CompiledShapeWhere { get; } = compiledShapeWhere;
            public BoundedRange Range { get; } = range;
            public bool EmitRowIndex { get; } = emitRowIndex;
            public bool EmitColumnIndex { get; } = emitColumnIndex;
            public TableRowsQuery? RowQuery { get; } = rowQuery;
            public TableColumnsQuery? ColumnQuery { get; } = columnQuery;
            public CellBordersQuery? BordersQuery { get; } = bordersQuery;
        }

        /// <summary>
        /// Returns null for a null cache, a null query or a table rejected by the where-filter, so
        /// callers get no entry rather than an empty table. Each scalar is read from the cache only
        /// when its flag is true; false and null both leave it null.
        /// </summary>
        internal static Table? ExtractTable(ICachedTable? cached, TableQuery? query)
        {
            if (cached == null || query == null)
                return null;

            var compiledTableWhere = CompiledTableWhere.From(query.Where);
            if (compiledTableWhere != null && !compiledTableWhere.Matches(cached))
                return null;
            
            // Both ranges are needed up front because rows walk their cells along the column range
            // and columns walk theirs along the row range. A 3-by-4 table gives rows 0..2 and
            // columns 0..3.
            var rowBoundedRange = GetBoundedRange(cached.RowsCount);
            var columnBoundedRange = GetBoundedRange(cached.ColumnsCount);
            
            var extracted = new Table
            {
                FirstCol = query.FirstCol == true ? cached.FirstCol : null,
                FirstRow = query.FirstRow == true ? cached.FirstRow : null,
                HorizBanding = query.HorizBanding == true ? cached.HorizBanding : null,
                LastCol = query.LastCol == true ? cached.LastCol : null,
                LastRow = query.LastRow == true ? cached.LastRow : null,
                VertBanding = query.VertBanding == true ? cached.VertBanding : null,
                Title = query.Title == true ? cached.Title : null,
                Rows = ExtractRows(cached, query.Rows, rowBoundedRange, columnBoundedRange),
                Columns = ExtractColumns(cached, query.Columns, columnBoundedRange, rowBoundedRange),
                Background = TableBackgroundExtractor.ExtractTableBackground(cached.Background, query.Background),
                Style = TableStyleExtractor.ExtractTableStyle(cached.Style, query.Style),
                ParentShape = ShapeExtractor.ExtractShape(cached.ParentShape, query.ParentShape)
            };

            return extracted;
        }

        /// <summary>
        /// Returns null when rows were not requested and an empty list when the table has no rows.
        /// Rows that fail the filter are skipped, not added as null, so a list position equals the
        /// row index only when nothing is skipped.
        /// </summary>
        private static IList<TableRow?>? ExtractRows(ICachedTable tableCache, TableRowsQuery? rowsQuery, BoundedRange rowRange, BoundedRange columnRange)
        {
            if (rowsQuery == null)
                return null;
            if (!rowRange.HasAny)
                return new List<TableRow?>();
            
            var extracted = new List<TableRow?>();
            var compiledRowWhere = CompiledTableRowWhere.From(rowsQuery.Where);
            // Cells in a row are addressed by column index, so the plan spans the column range. It
            // is built once and shared by every row.
            var cellsExtractionPlan = CreateCellsExtractionPlan(rowsQuery.Cells, columnRange);
            
            for (var rowIndex = rowRange.Start; rowIndex <= rowRange.End; rowIndex++)
            {
                if (!FilterAndTryGetRowsCache(tableCache, compiledRowWhere, rowIndex, out var rowCache)) continue;
                // ParentTable recurses through ExtractTable with the nested query, and the
                // recursion ends where a nested ParentTable query is null.
                var extractedRow = new TableRow
                {
                    Index = rowsQuery.Index == true ? rowIndex : null,
                    CellsCount = rowsQuery.CellsCount == true ? rowCache.CellsCount : null,
                    Height = rowsQuery.Height == true ? rowCache.Height : null,
                    Cells = ExtractCells(rowCache, cellsExtractionPlan),
                    ParentTable = ExtractTable(rowCache.ParentTable, rowsQuery.ParentTable)

                };
                extracted.Add(extractedRow);
            }

            return extracted;
        }

        /// <summary>
        /// Filters in two stages: the index check runs before the row is fetched, and the full
        /// where-check runs on the fetched row. The out value is meaningful only when true is
        /// returned.
        /// </summary>
        private static bool FilterAndTryGetRowsCache(ICachedTable tableCache, CompiledTableRowWhere? compiledRowWhere, int rowIndex, out ICachedTableRow rowCache) 
        {
                // pre-filter on index only when it is sufficient to avoid COM call
                if (compiledRowWhere != null && !compiledRowWhere.MatchesIndex(rowIndex))
                {
                    // The out parameter must be assigned on every path. ExtractRows skips the row
                    // without reading it when false comes back.
                    rowCache = null!;
                    return false;
                }

                // A failed lookup and a null row are handled alike: the row is skipped.
                if (!tableCache.TryGetRows(rowIndex, out rowCache) || rowCache == null)
                    return false;

                // full filter (this calls COM lazily only if needed, e.g., HeightMin/HeightMax)
                if (compiledRowWhere != null && !compiledRowWhere.Matches(rowCache))
                    return false;

                return true;
        }

        /// <summary>
        /// Works like ExtractRows, but for columns. Cells in a column are addressed by row index,
        /// so the cell plan spans the row range.
        /// </summary>
        private static IList<TableColumn?>? ExtractColumns(ICachedTable tableCache, TableColumnsQuery? columnsQuery, BoundedRange columnRange, BoundedRange rowRange)
        {
            if (columnsQuery == null)
                return null;
            if (!columnRange.HasAny)
                return new List<TableColumn?>();
            
            var extracted = new List<TableColumn?>();
            var compiledColumnWhere = CompiledTableColumnWhere.From(columnsQuery.Where);
            var cellsExtractionPlan = CreateCellsExtractionPlan(columnsQuery.Cells, rowRange);
            for (var columnIndex = columnRange.Start; columnIndex <= columnRange.End; columnIndex++)
            {
                if (!FilterAndTryGetColumnsCache(tableCache, compiledColumnWhere, columnIndex, out var columnCache)) continue;
                var extractedColumn = new TableColumn
                {
                    Index = columnsQuery.Index == true ? columnIndex : null,
                    CellsCount = columnsQuery.CellsCount == true ? columnCache.CellsCount : null,
                    Width = columnsQuery.Width == true ? columnCache.Width : null,
                    Cells = ExtractCells(columnCache, cellsExtractionPlan),
                    ParentTable = ExtractTable(columnCache.ParentTable, columnsQuery.ParentTable)
                };
                extracted.Add(extractedColumn);
            }

            return extracted;
        }

        /// <summary>
        /// Applies the same index-then-content filter as for rows. The out value is read only when
        /// true is returned.
        /// </summary>
        private static bool FilterAndTryGetColumnsCache(ICachedTable tableCache, CompiledTableColumnWhere? compiledColumnWhere, int columnIndex, out ICachedTableColumn columnCache)
        {
            // pre-filter on index only when it is sufficient to avoid COM call
            if (compiledColumnWhere != null && !compiledColumnWhere.MatchesIndex(columnIndex))
            {
                columnCache = null!;
                return false;
            }

            if (!tableCache.TryGetColumns(columnIndex, out columnCache) || columnCache == null)
                return false;

            // full filter (this calls COM lazily only if needed)
            if (compiledColumnWhere != null && !compiledColumnWhere.Matches(columnCache))
                return false;
            return true;
        }
        
        /// <summary>
        /// Extract cells by retrieving <see cref="ICachedTableCell"/> from a row axis via a delegate function.
        /// </summary>
        /// <param name="rowCache"><see cref="ICachedTableRow"/></param>
        /// <param name="plan"><see cref="CellsExtractionPlan"/></param>
        /// <returns>Extracted cells</returns>
        private static IList<TableCell?>? ExtractCells(ICachedTableRow rowCache, CellsExtractionPlan? plan)
        {
            // The getter ignores TryGetCells' return value and hands back the out value; a null
            // cell is then skipped in ExtractCellsCore. The loop index here is a column index, so
            // the pre-filter is the cell filter's parent-column check, and it is absent when the
            // plan has no cell filter.
            return ExtractCellsCore(
                columnIndex =>
                {
                    rowCache.TryGetCells(columnIndex, out var cellCache);
                    return cellCache;
                },
                plan?.CompiledWhere == null ? null : columnIndex => plan.CompiledWhere!.MatchesParentColumnIndex(columnIndex),
                plan
            );
        }
        
        /// <summary>
        /// Extract cells by retrieving <see cref="ICachedTableCell"/> from a column axis via a delegate function.
        /// </summary>
        /// <param name="columnCache"><see cref="ICachedTableColumn"/></param>
        /// <param name="plan"><see cref="CellsExtractionPlan"/></param>
        /// <returns>Extracted cells</returns>
        private static IList<TableCell?>? ExtractCells(ICachedTableColumn columnCache, CellsExtractionPlan? plan)
        {
            // Along a column the loop index is a row index, so the pre-filter uses the cell
            // filter's parent-row check.
            return ExtractCellsCore(
                rowIndex =>
                {
                    columnCache.TryGetCells(rowIndex, out var cellCache);
                    return cellCache;
                },
                plan?.CompiledWhere == null ? null : rowIndex => plan.CompiledWhere!.MatchesParentRowIndex(rowIndex),
                plan
            );
        }

        /// <summary>
        /// Extracts cells via a delegate function (e.g., <see cref="ICachedTableRow"/> or <see cref="ICachedTableColumn"/>).
        /// </summary>
        /// <param name="getCell">GetCells delegate function.</param>
        /// <param name="axisPreFilter">axisPreFilter delegate function.</param>
        /// <param name="plan"><see cref="CellsExtractionPlan"/></param>
        /// <returns>Extracted cells</returns>
        private static IList<TableCell?>? ExtractCellsCore(Func<int, ICachedTableCell?> getCell, Func<int, bool>? axisPreFilter, CellsExtractionPlan? plan)
        {
            // A null plan means cells were not requested and yields null. An empty range yields an
            // empty list.
            if (plan == null)
                return null;
            if (!plan.Range.HasAny)
                return new List<TableCell?>();
            
            var extracted = new List<TableCell?>();
            // For each index, the pre-filter runs before getCell, so excluded cells are never
            // fetched, and the full where-check runs only on fetched cells. Example: for range
            // 0..3 with a pre-filter that accepts only index 2, getCell is called once.
            for (var index = plan.Range.Start; index <= plan.Range.End; index++)
            {
                if (axisPreFilter != null && !axisPreFilter(index))
                    continue;

                var cached = getCell(index);
                if (cached == null)
                    continue;

                // apply compiled where (content checks incl. lazy COM calls only if needed)
                if (plan.CompiledWhere != null && !plan.CompiledWhere.Matches(cached))
                    continue;

                // ParentRow and ParentColumn go through ExtractTableRow and ExtractTableColumn.
                // Those size their own cell ranges from the parent's CellsCount instead of reusing
                // this plan's range.
                var extractedCell = new TableCell
                {
                    RowIndex  = plan.EmitRowIndex    ? cached.RowIndex    : null,
                    ColumnIndex = plan.EmitColumnIndex ? cached.ColumnIndex : null,
                    Shape = ExtractCellShape(cached.Shape, plan.ShapeQuery, plan.CompiledShapeWhere),
                    ParentRow = ExtractTableRow(cached.ParentRow, plan.RowQuery),
                    ParentColumn = ExtractTableColumn(cached.ParentColumn, plan.ColumnQuery),
                    Borders = CellBordersExtractor.ExtractCellBorders(cached.Borders, plan.BordersQuery)
                };

                extracted.Add(extractedCell);
            }

            return extracted;
        }

        /// <summary>
        /// Extracts one row reached as a cell's parent. Unlike ExtractRows, it applies the full
        /// filter without the index shortcut, takes Index from the cached row, and builds a new
        /// cell plan on every call.
        /// </summary>
        private static TableRow? ExtractTableRow(ICachedTableRow? cached, TableRowsQuery? query)
        {
            if (cached == null || query == null)
                return null;
            
            var compiledRowWhere = CompiledTableRowWhere.From(query.Where);
            if (compiledRowWhere != null && !compiledRowWhere.Matches(cached))
                return null;
            
            // A row's cells lie along the column axis, so its CellsCount sets the range. For
            // example, 4 cells give indices 0..3.
            var cellBounds = GetBoundedRange(cached.CellsCount);
            var extracted = new TableRow
            {
                Index = query.Index == true ? cached.Index : null,
                CellsCount = query.CellsCount == true ? cached.CellsCount : null,
                Height = query.Height == true ? cached.Height : null,
                Cells = ExtractCells(cached, CreateCellsExtractionPlan(query.Cells, cellBounds)),
                ParentTable = ExtractTable(cached.ParentTable, query.ParentTable)
            };

            return extracted;
        }
        
        /// <summary>
        /// Mirrors ExtractTableRow for a single column; a column with 5 cells walks row indices
        /// 0..4.
        /// </summary>
        private static TableColumn? ExtractTableColumn(ICachedTableColumn? cached, TableColumnsQuery? query)
        {
            if (cached == null || query == null)
                return null;
            
            var compiledColumnWhere = CompiledTableColumnWhere.From(query.Where);
            if (compiledColumnWhere != null && !compiledColumnWhere.Matches(cached))
                return null;

            var cellBounds = GetBoundedRange(cached.CellsCount);
            var extracted = new TableColumn
            {
                Index = query.Index == true ? cached.Index : null,
                CellsCount = query.CellsCount == true ? cached.CellsCount : null,
                Width = query.Width == true ? cached.Width : null,
                Cells = ExtractCells(cached, CreateCellsExtractionPlan(query.Cells, cellBounds)),
                ParentTable = ExtractTable(cached.ParentTable, query.ParentTable)
            };

            return extracted;
        }

        /// <summary>
        /// A missing shape or a missing shape query yields null. Otherwise the shape filter
        /// compiled once in the plan is passed along with the query.
        /// </summary>
        private static Shape? ExtractCellShape(ICachedShape? cachedShape, ShapesQuery? shapeQuery, CompiledShapeWhere? compiledShapeWhere)
        {
            if (cachedShape == null || shapeQuery == null)
                return null;

            return ShapeExtractor.ExtractShape(cachedShape, shapeQuery, compiledShapeWhere);
        }
        
        /// <summary>
        /// A null cells query gives a null plan, which makes the cell extractors return null. The
        /// shape filter is compiled only when a shape query exists, and each index flag becomes
        /// true only for an explicit true.
        /// </summary>
        private static CellsExtractionPlan? CreateCellsExtractionPlan(TableCellsQuery? cellsQuery, BoundedRange range)
        {
            if (cellsQuery == null)
                return null;
            
            var shapeQuery = cellsQuery.Shape;
            return new CellsExtractionPlan(
                CompiledTableCellWhere.From(cellsQuery.Where),
                shapeQuery: shapeQuery,
                compiledShapeWhere: shapeQuery == null ? null : CompiledShapeWhere.From(shapeQuery.Where),
                range: range,
                emitRowIndex: cellsQuery.RowIndex == true,
                emitColumnIndex: cellsQuery.ColumnIndex == true,
                rowQuery: cellsQuery.ParentRow,
                columnQuery: cellsQuery.ParentColumn,
                bordersQuery: cellsQuery.Borders);
        }
        
        /// <summary>
        /// Maps a count to an inclusive zero-based range; the pattern `is &gt; 0` treats null, zero
        /// and negative counts alike as empty. For example, 3 gives Start 0, End 2, HasAny true,
        /// and null gives Start 0, End -1, HasAny false.
        /// </summary>
        private static BoundedRange GetBoundedRange(int? count)
        {
            return count is > 0
                ? new BoundedRange(Start: 0, End: count.Value - 1, HasAny: true)
                : new BoundedRange(Start: 0, End: -1, HasAny: false);
        }
    }
}
