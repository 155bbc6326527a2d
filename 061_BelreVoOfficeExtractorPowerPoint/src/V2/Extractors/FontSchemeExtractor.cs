/*
 * Selects from a cached font scheme the major and minor font entries for Latin, East Asian and
 * complex-script text that the query marks as wanted, after checking the query's filter.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class FontSchemeExtractor
    {
        internal static FontScheme? ExtractFontScheme(ICachedFontScheme? cached, FontSchemeQuery? query)
        {
            // A missing scheme or query short-circuits to null before the filter is built.
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledFontSchemeWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // Each of the six entries is copied only when its flag is exactly true; a null or
            // false flag leaves that entry null in the result.
            var fontScheme = new FontScheme
            {
                LatinMajorFont = query.LatinMajorFont == true ? cached.LatinMajorFont : null,
                LatinMinorFont = query.LatinMinorFont == true ? cached.LatinMinorFont : null,
                EastAsianMajorFont = query.EastAsianMajorFont == true ? cached.EastAsianMajorFont : null,
                EastAsianMinorFont = query.EastAsianMinorFont == true ? cached.EastAsianMinorFont : null,
                ComplexScriptMajorFont = query.ComplexScriptMajorFont == true ? cached.ComplexScriptMajorFont : null,
                ComplexScriptMinorFont = query.ComplexScriptMinorFont == true ? cached.ComplexScriptMinorFont : null
            };
            return fontScheme;
        }
    }
}
