/*
 * Describes one extra color through a helper entry element and an Rgb string.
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
    public interface ICachedExtraColor
    {
        /// <summary>
        /// Element is an ExtraColorEntry from the helpers namespace rather than an interop type.
        /// </summary>
        PowerPointInteropHelpers.ExtraColorEntry Element { get; }

        /// <summary>
        /// Rgb is a nullable string, typed the same way as ICachedColorFormat.Rgb.
        /// </summary>
        bool TryGetRgb(out string? value);

        string? Rgb { get; }
    }
}
