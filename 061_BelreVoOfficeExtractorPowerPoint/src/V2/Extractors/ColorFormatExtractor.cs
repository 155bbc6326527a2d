using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using CoreSchema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Provides methods to extract a <see cref="ICachedColorFormat"/> into a <see cref="CoreSchema.ColorFormat"/>.
    /// </summary>
    public static class ColorFormatExtractor
    {
        /// <summary>
        /// Used for both underline colour and highlight, each with its own sub-query, so one can be
        /// filled while the other is null.
        /// </summary>
        internal static CoreSchema.ColorFormat ExtractColorFormat(ICachedColorFormat cached, ColorFormatQuery query)
        {
            // Null cached colour or null query returns null before any where evaluation.
            if (cached == null || query == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledColorFormatWhere.From(query.Where);
            // A colour failing the where returns null, indistinguishable from a colour that was
            // never requested.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.ColorFormat
            {
                Rgb = query.Rgb.GetValueOrDefault() ? cached.Rgb : null,
                Type = query.Type.GetValueOrDefault() ? cached.Type : null,
                ThemeColorIndex = query.ThemeColorIndex.GetValueOrDefault() ? cached.ThemeColorIndex : null,
                Brightness = query.Brightness.GetValueOrDefault() ? cached.Brightness : null,
                TintAndShade = query.TintAndShade.GetValueOrDefault() ? cached.TintAndShade : null
            };
        }
    }
}
