/*
 * Describes the position and size of an interop ChartArea as four nullable doubles. Each can be
 * read through a TryGet method returning bool with an out parameter, or through a property of the
 * same type.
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
    public interface ICachedChartArea
    {
        /// <summary>
        /// Element exposes the interop ChartArea that the four values belong to.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.ChartArea Element { get; }

        /// <summary>
        /// Top, Left, Width and Height are doubles here, while the ICachedCrop measurements are
        /// floats.
        /// </summary>
        bool TryGetTop(out double? value);

        double? Top { get; }

        bool TryGetLeft(out double? value);

        double? Left { get; }

        bool TryGetWidth(out double? value);

        double? Width { get; }

        bool TryGetHeight(out double? value);

        double? Height { get; }
    }
}
