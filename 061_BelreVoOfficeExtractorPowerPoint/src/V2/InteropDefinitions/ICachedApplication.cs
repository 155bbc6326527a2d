/*
 * Describes a read view over the PowerPoint Application object: its version, its active
 * presentation and the list of its presentations. Each readable value comes as a TryGet method
 * returning bool with an out parameter, or as a property.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedApplication
    {
        Microsoft.Office.Interop.PowerPoint.Application Element { get; }

        bool TryGetVersion(out string? value);

        string? Version { get; }

        /// <summary>
        /// The TryGet form hands back the raw interop Presentation. The ActivePresentation property
        /// instead returns the ICachedExtractedPresentationRef wrapper, so the two members have
        /// different result types.
        /// </summary>
        bool TryGetActivePresentation(out Microsoft.Office.Interop.PowerPoint.Presentation? value);

        ICachedExtractedPresentationRef ActivePresentation { get; }

        /// <summary>
        /// Presentations has no TryGet counterpart and is exposed only as a read-only list of
        /// wrappers.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<ICachedExtractedPresentationRef> Presentations { get; }
    }
}
