/*
 * Describes a table cell through context for its parent row, parent column and both indices, a
 * navigation to the cell's shape, and a lazily yielded list of its borders. Reading the borders
 * walks every PowerPoint border type and keeps only those whose line format can be fetched.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TableCell), typeof(TableCellsQuery))]
    public static class TableCellDefinition
    {
        /// <summary>
        /// A row context and a column context are both declared, matching the grid-axis entries in
        /// TableRowDefinition and TableColumnDefinition that lead to this definition.
        /// </summary>
        [InteropContext(ReferenceType = typeof(TableRowDefinition))]
        public static dynamic ParentRow                { get; }
        [InteropContext(ReferenceType = typeof(TableColumnDefinition))]
        public static dynamic ParentColumn             { get; }
        [InteropContext]
        public static int?    RowIndex                 { get; }
        [InteropContext]
        public static int?    ColumnIndex              { get; }

        [InteropNavigation(typeof(ShapeDefinition))]
        public static AliasPP.Shape Shape(AliasPP.Cell c) =>  c.Shape;

        [InteropCollection(typeof(CellBorderDefinition))]
        public static IEnumerable<CellBorderEntry> Borders(AliasPP.Cell c)
        {
            // If the Borders collection cannot be read at all, the sequence ends empty before any
            // border type is tried.
            if(!SafeAccessor.TryGet(() => c.Borders, out AliasPP.Borders borders))
                yield break;

            // Enum.GetValues returns the border types in ascending value order, so entries come
            // out in that order. Each type is converted before its lookup, and a type whose line
            // format cannot be read is skipped instead of ending the list.
            foreach(AliasPP.PpBorderType ppType in Enum.GetValues(typeof(AliasPP.PpBorderType)))
            {
                CellBorderType        ccType = LineEnumConverter.ConvertCellBorderType(ppType);
                if(SafeAccessor.TryGet(() => c.Borders[ppType], out AliasPP.LineFormat format))
                    yield return new CellBorderEntry(ccType, format);
            }
        }
    }
}
