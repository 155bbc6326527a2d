/*
 * Converts an Office glow format to the schema GlowFormat, returning null when there is no source
 * object or when the values read are out of range.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class GlowFormatExtractor
    {
        public static GlowFormat Extract(Microsoft.Office.Core.GlowFormat glowFormat)
        {
            if (glowFormat is null)
            {
                return null;
            }

            var transparency = ComSafeAccessor.TryGetAsNullable(() => glowFormat.Transparency);
            var radius = ComSafeAccessor.TryGetAsNullable(() => glowFormat.Radius);

            // A radius that could not be read is null, and null <= 0f is false, so it passes.
            // Radius 0, or transparency 1.2, returns null, while radius 5 with transparency 0.5 is
            // kept.
            if (radius <= 0f || transparency.HasValue && (transparency < 0f || transparency > 1f))
            {
                return null;
            }

            var color = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => glowFormat.Color));

            return new GlowFormat
            {
                Radius = radius,
                Transparency = transparency,
                Color = color,
            };
        }
    }
}
