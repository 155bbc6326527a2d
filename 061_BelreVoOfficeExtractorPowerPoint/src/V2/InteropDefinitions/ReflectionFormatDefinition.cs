using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using ReflectionFormat = Microsoft.Office.Core.ReflectionFormat;
using OEIPPT = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using OEIPPTEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The reflection format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.ReflectionFormat), typeof(ReflectionFormatQuery))]
    public static class ReflectionFormatDefinition
    {
        /// <summary>
        /// Gets the type of the reflection.
        /// </summary>
        /// <param name="rf">The rf.</param>
        /// <returns>The reflection type.</returns>
        public static OEIPPTEnums.ReflectionType? Type(ReflectionFormat rf)
        {
            // A reflection whose type cannot be read returns null instead of throwing. The float
            // properties in this class are read unguarded, so only the type read is shielded here.
            if(!SafeAccessor.TryGet(() => rf.Type, out MsoReflectionType val))
                return null;
            
            // The interop reflection type is mapped into the product enum through the shared
            // effect converter.
            return OEIPPT.EffectEnumConverter.ConvertReflectionType(val);
        }

        /// <summary>
        /// Gets the transparency.
        /// </summary>
        /// <param name="rf">The rf.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(ReflectionFormat rf)
            => rf.Transparency;

        /// <summary>
        /// Gets the size.
        /// </summary>
        /// <param name="rf">The rf.</param>
        /// <returns>The size.</returns>
        public static float? Size(ReflectionFormat rf)
            => rf.Size;

        /// <summary>
        /// Gets the blur.
        /// </summary>
        /// <param name="rf">The rf.</param>
        /// <returns>The blur.</returns>
        public static float? Blur(ReflectionFormat rf)
            => rf.Blur;

        /// <summary>
        /// Gets the offset.
        /// </summary>
        /// <param name="rf">The rf.</param>
        /// <returns>The offset.</returns>
        public static float? Offset(ReflectionFormat rf)
            => rf.Offset;
    }
}
