/*
 * Describes one table cell border through a helper entry element, its border type as a core
 * CellBorderType enum, and its line format.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropInterfaces = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using PowerPointInteropQuerying = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using PowerPointInteropQueries = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using PowerPointInteropHelpers = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedCellBorder
    {
        /// <summary>
        /// Element is a CellBorderEntry from the helpers namespace rather than an interop type.
        /// </summary>
        PowerPointInteropHelpers.CellBorderEntry Element { get; }

        bool TryGetType(out PowerPointCoreEnums.CellBorderType? value);

        PowerPointCoreEnums.CellBorderType? Type { get; }

        /// <summary>
        /// TryGetLineFormat yields the raw interop LineFormat with a non-nullable out type. The
        /// LineFormat property returns the ICachedLineFormat wrapper, so callers get different
        /// result types from the two members.
        /// </summary>
        bool TryGetLineFormat(out Microsoft.Office.Interop.PowerPoint.LineFormat value);

        PowerPointInteropInterfaces.ICachedLineFormat LineFormat { get; }
    }
}
