/*
 * Describes a reference to an interop Presentation through its full name and an open presentation
 * id.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedExtractedPresentationRef
    {
        /// <summary>
        /// Element is the raw interop Presentation.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.Presentation Element { get; }

        bool TryGetFullName(out string? value);

        string? FullName { get; }

        /// <summary>
        /// OpenPresentationId is a string, separate from FullName.
        /// </summary>
        bool TryGetOpenPresentationId(out string? value);

        string? OpenPresentationId { get; }
    }
}
