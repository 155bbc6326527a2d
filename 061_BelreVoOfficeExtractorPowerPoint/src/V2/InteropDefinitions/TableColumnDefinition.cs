/*
 * Describes one table column: its width, its cell count, and a grid axis that reaches the column's
 * cells through the parent table. The ParentTable and Index context members supply the table and
 * the column position used for that lookup.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TableColumn), typeof(TableColumnsQuery))]
    public static class TableColumnDefinition
    {
        [InteropContext(ReferenceType = typeof(TableDefinition))]
        public static dynamic ParentTable               { get; }
        [InteropContext]
        public static int?    Index                     { get; }
        
        public static float? Width(AliasPP.Column c) => c.Width;

        /// <summary>
        /// The axis goes Via ParentTable At Index and passes the position as columnIndex, which is
        /// the parameter name of TableDefinition.Cells. CellsCount is named as the member that
        /// gives the column's cell count.
        /// </summary>
        [InteropGridAxis(typeof(TableCellDefinition), nameof(CellsCount), Via = nameof(ParentTable), At = nameof(Index), As = "columnIndex")]
        public static AliasPP.Cell Cells { get; }

        public static int? CellsCount(AliasPP.Column c) => c.Cells.Count;
    }

}
