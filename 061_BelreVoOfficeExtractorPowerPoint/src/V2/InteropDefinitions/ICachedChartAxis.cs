/*
 * Describes one interop chart Axis: its type, group and category type as core enums, its title,
 * its scale limits and scale type, and whether plot order is reversed. Each value is nullable and
 * is offered both as a TryGet method with a bool result and an out parameter, and as a property.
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
    public interface ICachedChartAxis
    {
        Microsoft.Office.Interop.PowerPoint.Axis Element { get; }

        /// <summary>
        /// Type, AxisGroup and CategoryType each use their own core enum rather than the interop
        /// values.
        /// </summary>
        bool TryGetType(out PowerPointCoreEnums.ChartAxisType? value);

        PowerPointCoreEnums.ChartAxisType? Type { get; }

        bool TryGetAxisGroup(out PowerPointCoreEnums.ChartAxisGroup? value);

        PowerPointCoreEnums.ChartAxisGroup? AxisGroup { get; }

        bool TryGetCategoryType(out PowerPointCoreEnums.ChartCategoryType? value);

        PowerPointCoreEnums.ChartCategoryType? CategoryType { get; }

        bool TryGetHasTitle(out bool? value);

        bool? HasTitle { get; }

        /// <summary>
        /// HasTitle and AxisTitle are separate members, so reading the title string does not depend
        /// on first reading the flag.
        /// </summary>
        bool TryGetAxisTitle(out string? value);

        string? AxisTitle { get; }

        /// <summary>
        /// MinimumScale and MaximumScale are nullable doubles, read independently of each other and
        /// of ScaleType.
        /// </summary>
        bool TryGetMinimumScale(out double? value);

        double? MinimumScale { get; }

        bool TryGetMaximumScale(out double? value);

        double? MaximumScale { get; }

        bool TryGetScaleType(out PowerPointCoreEnums.ChartScaleType? value);

        PowerPointCoreEnums.ChartScaleType? ScaleType { get; }

        /// <summary>
        /// ReversePlotOrder is a nullable bool with its own TryGet form.
        /// </summary>
        bool TryGetReversePlotOrder(out bool? value);

        bool? ReversePlotOrder { get; }
    }
}
