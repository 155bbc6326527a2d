/*
 * Describes an interop PlotArea as two sets of four nullable doubles, an outer rectangle and an
 * Inside rectangle. Each value is available through a TryGet method with a bool result and an out
 * parameter, or through a property.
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
    public interface ICachedChartPlotArea
    {
        /// <summary>
        /// Element gives the interop PlotArea these values describe.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.PlotArea Element { get; }

        /// <summary>
        /// Top, Left, Width and Height form the outer rectangle, and they share the double type
        /// used by ICachedChartArea.
        /// </summary>
        bool TryGetTop(out double? value);

        double? Top { get; }

        bool TryGetLeft(out double? value);

        double? Left { get; }

        bool TryGetWidth(out double? value);

        double? Width { get; }

        bool TryGetHeight(out double? value);

        double? Height { get; }

        /// <summary>
        /// InsideTop, InsideLeft, InsideWidth and InsideHeight are separate members from the outer
        /// four, so both rectangles can be read independently.
        /// </summary>
        bool TryGetInsideTop(out double? value);

        double? InsideTop { get; }

        bool TryGetInsideLeft(out double? value);

        double? InsideLeft { get; }

        bool TryGetInsideWidth(out double? value);

        double? InsideWidth { get; }

        bool TryGetInsideHeight(out double? value);

        double? InsideHeight { get; }
    }
}
