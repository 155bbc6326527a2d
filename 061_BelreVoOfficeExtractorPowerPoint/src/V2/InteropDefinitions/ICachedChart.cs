/*
 * Describes a read view over an interop Chart. Scalar settings come as nullable values, each with
 * a TryGet counterpart returning bool and an out parameter. Nested parts of the chart come as
 * wrapped interfaces. For title, legend, plot area and chart area, the TryGet method returns the
 * raw interop object, while the property of the same name returns the matching ICached wrapper, so
 * the two forms are not interchangeable. Axes is exposed only as a read-only list, and ParentShape
 * returns an ICachedShape.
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
    public interface ICachedChart
    {
        Microsoft.Office.Interop.PowerPoint.Chart Element { get; }

        /// <summary>
        /// ChartType is surfaced as the core ChartType enum rather than the interop chart type.
        /// </summary>
        bool TryGetChartType(out PowerPointCoreEnums.ChartType? value);

        PowerPointCoreEnums.ChartType? ChartType { get; }

        bool TryGetChartStyle(out int? value);

        int? ChartStyle { get; }

        bool TryGetHasTitle(out bool? value);

        bool? HasTitle { get; }

        bool TryGetHasLegend(out bool? value);

        bool? HasLegend { get; }

        bool TryGetHasDataTable(out bool? value);

        bool? HasDataTable { get; }

        /// <summary>
        /// Elevation, Rotation and Perspective are nullable ints, each with its own TryGet form.
        /// </summary>
        bool TryGetElevation(out int? value);

        int? Elevation { get; }

        bool TryGetRotation(out int? value);

        int? Rotation { get; }

        bool TryGetPerspective(out int? value);

        int? Perspective { get; }

        bool TryGetBarShape(out PowerPointCoreEnums.ChartBarShape? value);

        PowerPointCoreEnums.ChartBarShape? BarShape { get; }

        /// <summary>
        /// PlotBy uses the core RowCol enum.
        /// </summary>
        bool TryGetPlotBy(out PowerPointCoreEnums.RowCol? value);

        PowerPointCoreEnums.RowCol? PlotBy { get; }

        bool TryGetDisplayBlanksAs(out PowerPointCoreEnums.DisplayBlanksAs? value);

        PowerPointCoreEnums.DisplayBlanksAs? DisplayBlanksAs { get; }

        bool TryGetShowDataLabelsOverMaximum(out bool? value);

        bool? ShowDataLabelsOverMaximum { get; }

        /// <summary>
        /// ChartGroupCount is only a count; this interface exposes no list of chart groups.
        /// </summary>
        bool TryGetChartGroupCount(out int? value);

        int? ChartGroupCount { get; }

        /// <summary>
        /// Title, Legend, PlotArea and ChartArea all follow one pattern. The TryGet out parameter
        /// is the non-nullable interop type, and the property is the ICached wrapper for that type.
        /// </summary>
        bool TryGetTitle(out Microsoft.Office.Interop.PowerPoint.ChartTitle value);

        PowerPointInteropInterfaces.ICachedChartTitle Title { get; }

        bool TryGetLegend(out Microsoft.Office.Interop.PowerPoint.Legend value);

        PowerPointInteropInterfaces.ICachedChartLegend Legend { get; }

        bool TryGetPlotArea(out Microsoft.Office.Interop.PowerPoint.PlotArea value);

        PowerPointInteropInterfaces.ICachedChartPlotArea PlotArea { get; }

        bool TryGetChartArea(out Microsoft.Office.Interop.PowerPoint.ChartArea value);

        PowerPointInteropInterfaces.ICachedChartArea ChartArea { get; }

        /// <summary>
        /// Axes has no TryGet counterpart and is the only collection on this interface.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<PowerPointInteropInterfaces.ICachedChartAxis> Axes { get; }

        /// <summary>
        /// ParentShape is non-nullable and has no TryGet counterpart.
        /// </summary>
        PowerPointInteropInterfaces.ICachedShape ParentShape { get; }
    }
}
