/*
 * Converts an Office reflection format into the schema ReflectionFormat, or returns null when the
 * input is null or its values are out of range. A second overload reads a table background's
 * reflection and routes it through the same conversion.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using static BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers.NullableConversionExtensions;
using ReflectionFormat = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.ReflectionFormat;
using TableBackground = Microsoft.Office.Interop.PowerPoint.TableBackground;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class ReflectionExtractor
    {
        public static ReflectionFormat Extract(Microsoft.Office.Core.ReflectionFormat reflectionFormat)
        {
            if (reflectionFormat == null)
            {
                return null;
            }

            var transparency = ComSafeAccessor.TryGetAsNullable(() => reflectionFormat.Transparency);
            var blur = ComSafeAccessor.TryGetAsNullable(() => reflectionFormat.Blur);
            var size = ComSafeAccessor.TryGetAsNullable(() => reflectionFormat.Size);

            // Out-of-range values reject the whole reflection: a transparency of 1.5 or a blur of
            // -2 returns null. A value that couldn't be read is null, and lifted comparisons with
            // null are false, so a missing value never causes rejection.
            if (transparency < 0 || transparency > 1)
            {
                return null;
            }

            if (blur < 0 || size < 0)
            {
                return null;
            }

            return new ReflectionFormat
            {
                Blur = blur,
                Transparency = transparency,
                Type = ComSafeAccessor.TryGetAsNullable(() => reflectionFormat.Type).ConvertIfHasValue(EffectEnumConverter.ConvertReflectionType),
                Size = size,
                Offset = ComSafeAccessor.TryGetAsNullable(() => reflectionFormat.Offset)
            };
        }

        /// <summary>
        /// A null background passes a null reflection through ?. and gets null back. The whole call
        /// is also wrapped in ComSafeAccessor.TryGet.
        /// </summary>
        internal static ReflectionFormat Extract(TableBackground interopTableBackground) => ComSafeAccessor.TryGet(() => Extract(interopTableBackground?.Reflection));
    }
}
