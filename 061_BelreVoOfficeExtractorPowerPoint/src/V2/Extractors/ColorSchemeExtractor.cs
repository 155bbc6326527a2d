/*
 * Copies a cached color scheme into a ColorScheme, one slot per requested property. The query's
 * filter is compiled first and, when it rejects the scheme, the whole result is null; a missing
 * source or query also yields null.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ColorSchemeExtractor
    {
        internal static ColorScheme? ExtractColorScheme(ICachedColorScheme? cached, ColorSchemeQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            // Filtering happens before any property is read, so a rejected scheme costs no
            // copying; a null compiled filter lets every scheme through.
            var compiledWhere = CompiledColorSchemeWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // Only flags equal to true copy a slot: Accent1 = true with Accent2 = false returns
            // the cached Accent1 and a null Accent2, so a null in the output means either not
            // requested or null in the source.
            var colorScheme = new ColorScheme
            {
                Dark1 = query.Dark1 == true ? cached.Dark1 : null,
                Light1 = query.Light1 == true ? cached.Light1 : null,
                Dark2 = query.Dark2 == true ? cached.Dark2 : null,
                Light2 = query.Light2 == true ? cached.Light2 : null,
                Accent1 = query.Accent1 == true ? cached.Accent1 : null,
                Accent2 = query.Accent2 == true ? cached.Accent2 : null,
                Accent3 = query.Accent3 == true ? cached.Accent3 : null,
                Accent4 = query.Accent4 == true ? cached.Accent4 : null,
                Accent5 = query.Accent5 == true ? cached.Accent5 : null,
                Accent6 = query.Accent6 == true ? cached.Accent6 : null,
                Hyperlink = query.Hyperlink == true ? cached.Hyperlink : null,
                FollowedHyperlink = query.FollowedHyperlink == true ? cached.FollowedHyperlink : null
            };
            return colorScheme;
        }
    }
}
