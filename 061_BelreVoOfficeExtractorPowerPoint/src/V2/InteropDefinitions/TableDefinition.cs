/*
 * Describes a PowerPoint table: its header, total and banding flags, its title, rows, columns,
 * cell grid, background and style. Rows, columns and cells take zero-based indices and convert
 * them to the one-based positions that the interop collections use. The count members RowsCount
 * and ColumnsCount are marked InteropExclude and are named by the indexed attributes.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Table), typeof(TableQuery))]
    public static class TableDefinition
    {
        [InteropContext(ReferenceType = typeof(ShapeDefinition))]
        public static dynamic ParentShape               { get; }

        public static bool?   FirstCol(AliasPP.Table t) => t.FirstCol;
        public static bool?   FirstRow(AliasPP.Table t) => t.FirstRow;
        public static bool?   HorizBanding(AliasPP.Table t) => t.HorizBanding;
        public static bool?   LastCol(AliasPP.Table t) => t.LastCol;
        public static bool?   LastRow(AliasPP.Table t) => t.LastRow;
        public static bool?   VertBanding(AliasPP.Table t) => t.VertBanding;

        public static string  Title(AliasPP.Table t) => t.Title;

        /// <summary>
        /// Index 0 reads Rows[1], the first row. The PassSelf and PassIndex strings match the
        /// camel-cased ParentTable and Index members of TableRowDefinition.
        /// </summary>
        [InteropIndexed(typeof(TableRowDefinition), nameof(RowsCount), PassSelf = "parentTable", PassIndex = "index")]
        public static AliasPP.Row Rows(AliasPP.Table t, int index) => t.Rows[index + 1];

        [InteropExclude]
        public static int? RowsCount(AliasPP.Table t) => t.Rows.Count;

        [InteropIndexed(typeof(TableColumnDefinition), nameof(ColumnsCount), PassSelf = "parentTable", PassIndex = "index")]
        public static AliasPP.Column Columns(AliasPP.Table t, int index) => t.Columns[index + 1];

        [InteropExclude]
        public static int? ColumnsCount(AliasPP.Table t) => t.Columns.Count;

        /// <summary>
        /// Both indices shift by one, so rowIndex 0 and columnIndex 2 read Cell(1, 3), the third
        /// cell of the first row. These parameter names are the As values used by the row and
        /// column grid axes.
        /// </summary>
        [InteropGrid(typeof(TableCellDefinition))]
        public static AliasPP.Cell Cells(AliasPP.Table t, int rowIndex, int columnIndex) => t.Cell(rowIndex + 1, columnIndex + 1);

        [InteropNavigation(typeof(TableBackgroundDefinition))]
        public static AliasPP.TableBackground Background(AliasPP.Table t) => t.Background;

        [InteropNavigation(typeof(TableStyleDefinition))]
        public static AliasPP.TableStyle Style(AliasPP.Table t) => t.Style;
    }
}
