using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using SoftEdgeFormat = Microsoft.Office.Core.SoftEdgeFormat;
using OEIPPT = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using OEIPPTEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The soft edge format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.SoftEdgeFormat), typeof(SoftEdgeFormatQuery))]
    public static class SoftEdgeFormatDefinition
    {
        /// <summary>
        /// Gets the type.
        /// </summary>
        /// <param name="se">The se.</param>
        /// <returns>The soft edge type.</returns>
        public static OEIPPTEnums.SoftEdgeType? Type(SoftEdgeFormat se)
        {
            // The soft edge type read is guarded, so a failure yields null. The Radius read below
            // has no such guard.
            if(!SafeAccessor.TryGet(() => se.Type, out MsoSoftEdgeType val))
                return null;
            
            // The shared effect converter maps the interop value into the product's soft edge
            // enum.
            return OEIPPT.EffectEnumConverter.ConvertSoftEdgeType(val);
        }

        /// <summary>
        /// Gets the radius.
        /// </summary>
        /// <param name="se">The se.</param>
        /// <returns>The radius.</returns>
        public static float? Radius(SoftEdgeFormat se)
            => se.Radius;
    }
}
