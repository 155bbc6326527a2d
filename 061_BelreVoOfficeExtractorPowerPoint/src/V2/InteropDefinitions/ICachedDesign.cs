/*
 * Describes an interop Design through its name and its slide master.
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
    public interface ICachedDesign
    {
        /// <summary>
        /// Element is the raw interop Design.
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.Design Element { get; }

        bool TryGetName(out string? value);

        string? Name { get; }

        /// <summary>
        /// TryGetSlideMaster yields the raw interop Master through a non-nullable out parameter,
        /// while SlideMaster returns the ICachedMaster wrapper.
        /// </summary>
        bool TryGetSlideMaster(out Microsoft.Office.Interop.PowerPoint.Master value);

        PowerPointInteropInterfaces.ICachedMaster SlideMaster { get; }
    }
}
