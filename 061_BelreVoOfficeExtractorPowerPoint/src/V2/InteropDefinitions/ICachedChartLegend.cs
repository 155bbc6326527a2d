/*
 * Describes an interop chart Legend through three things: its position as a core
 * ChartLegendPosition enum, an IncludeInLayout flag, and its entries as ICachedChartLegendEntry
 * wrappers.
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
    public interface ICachedChartLegend
    {
        /// <summary>
        /// Element gives the interop Legend itself.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.Legend Element { get; }

        bool TryGetPosition(out PowerPointCoreEnums.ChartLegendPosition? value);

        PowerPointCoreEnums.ChartLegendPosition? Position { get; }

        bool TryGetIncludeInLayout(out bool? value);

        bool? IncludeInLayout { get; }

        /// <summary>
        /// Entries has no TryGet counterpart and is exposed only as a read-only list. Each entry
        /// carries its own Element and Index.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<PowerPointInteropInterfaces.ICachedChartLegendEntry> Entries { get; }
    }
}
