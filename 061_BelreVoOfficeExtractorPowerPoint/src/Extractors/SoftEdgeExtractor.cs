using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Object for extracting soft edge.
    /// </summary>
    internal static class SoftEdgeExtractor
    {
        /// <summary>
        /// Extracts a schema soft edge format from an interop soft edge format.
        /// </summary>
        /// <param name="softEdgeFormat">The interop soft edge format to extract.</param>
        /// <returns>The schema soft edge format, or null if no interop soft edge format was given.</returns>
        public static SoftEdgeFormat Extract(Microsoft.Office.Core.SoftEdgeFormat softEdgeFormat)
        {
            // A null input gives a null result.
            if (softEdgeFormat == null) return null;

            float? radius = ComSafeAccessor.TryGetAsNullable(() => softEdgeFormat.Radius);
            // A radius of zero or below counts as "no soft edge", so null is returned instead of
            // an empty format. A radius that could not be read is null; the lifted comparison is
            // then false, so a format is still returned, with a null Radius.
            if (radius <= 0f) return null;

            return new SoftEdgeFormat()
            {
                Radius = radius,
                Type = ComSafeAccessor.TryGetAsNullable(() => softEdgeFormat.Type)
                    .ConvertIfHasValue(EffectEnumConverter.ConvertSoftEdgeType),
            };
        }
    }
}
