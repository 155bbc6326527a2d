/*
 * Declares the contract for turning a live interop Presentation object into the core V2 schema
 * Presentation, with an optional PresentationQuery passed as options.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropInterfaces = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using PowerPointInteropQuerying = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using PowerPointInteropQueries = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using PowerPointInteropHelpers = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2
{
    /// <summary>
    /// Single-method interface, so each implementation is fully described by how it performs
    /// Extract.
    /// </summary>
    public interface IPresentationExtractor2
    {
        /// <summary>
        /// options defaults to null, so callers may omit it. How a null query is handled is left to
        /// the implementing class.
        /// </summary>
        PowerPointCore.V2.Schema.Presentation Extract(
            Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation,
            PowerPointInteropQueries.PresentationQuery? options = null);
    }
}
