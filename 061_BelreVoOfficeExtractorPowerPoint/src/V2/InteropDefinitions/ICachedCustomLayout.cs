/*
 * Describes an interop CustomLayout with several parts. Its name, size, matching name and flags
 * come as nullable values, each with a TryGet counterpart. Its background and headers and footers
 * come as wrapped interfaces. Its shapes come as a read-only list, and ParentMaster gives the
 * master it belongs to.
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
    public interface ICachedCustomLayout
    {
        /// <summary>
        /// Element is the raw interop CustomLayout.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.CustomLayout Element { get; }

        bool TryGetName(out string? value);

        string? Name { get; }

        bool TryGetHeight(out float? value);

        float? Height { get; }

        bool TryGetWidth(out float? value);

        float? Width { get; }

        /// <summary>
        /// MatchingName is a separate string from Name, each with its own TryGet form.
        /// </summary>
        bool TryGetMatchingName(out string? value);

        string? MatchingName { get; }

        bool TryGetPreserved(out bool? value);

        bool? Preserved { get; }

        /// <summary>
        /// DisplayMasterShapes and FollowMasterBackground are nullable bools that concern the
        /// parent master.
        /// </summary>
        bool TryGetDisplayMasterShapes(out bool? value);

        bool? DisplayMasterShapes { get; }

        bool TryGetFollowMasterBackground(out bool? value);

        bool? FollowMasterBackground { get; }

        /// <summary>
        /// Background and HeadersFooters follow one pattern: the TryGet out parameter is the
        /// non-nullable interop type, and the property returns the ICached wrapper.
        /// </summary>
        bool TryGetBackground(out Microsoft.Office.Interop.PowerPoint.FillFormat value);

        PowerPointInteropInterfaces.ICachedFillFormat Background { get; }

        bool TryGetHeadersFooters(out Microsoft.Office.Interop.PowerPoint.HeadersFooters value);

        PowerPointInteropInterfaces.ICachedHeadersFooters HeadersFooters { get; }

        /// <summary>
        /// Shapes has no TryGet counterpart and is exposed only as a read-only list of
        /// ICachedShape.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<PowerPointInteropInterfaces.ICachedShape> Shapes { get; }

        /// <summary>
        /// ParentMaster returns ICachedMaster, the same interface type that
        /// ICachedDesign.SlideMaster returns.
        /// </summary>
        PowerPointInteropInterfaces.ICachedMaster ParentMaster { get; }
    }
}
