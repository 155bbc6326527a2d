/*
 * Describes one table row: its height, its cell count, and a grid axis to its cells through the
 * parent table. It mirrors TableColumnDefinition, except that the position is passed as rowIndex.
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
    [InteropDefinition(typeof(TableRow), typeof(TableRowsQuery))]
    public static class TableRowDefinition
    {
        [InteropContext(ReferenceType = typeof(TableDefinition))]
        public static dynamic ParentTable               { get; }
        [InteropContext]
        public static int?    Index                     { get; }

        public static float?  Height(AliasPP.Row r) =>  r.Height;


        /// <summary>
        /// The axis reaches cells through ParentTable at this row's Index, and names CellsCount as
        /// the member that gives the row's cell count.
        /// </summary>
        [InteropGridAxis(typeof(TableCellDefinition), nameof(CellsCount), Via = nameof(ParentTable), At = nameof(Index), As = "rowIndex")]
        public static AliasPP.Cell Cells { get; }

        public static int? CellsCount(AliasPP.Row r) => r.Cells.Count;
    }
}
