/*
 * Wraps a cached text style's per-level settings in a TextStyle after the query's filter accepts
 * it. TextStylesExtractor calls it once each for the title, body and default styles.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class TextStyleExtractor
    {
        internal static TextStyle? ExtractTextStyle(ICachedTextStyle? cached, TextStyleQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledTextStyleWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // The whole cached style, not a property of it, is handed to TextStyleLevelsExtractor
            // along with the levels sub-query.
            var textStyle = new TextStyle
            {
                Levels = TextStyleLevelsExtractor.ExtractLevels(cached, query.Levels)
            };
            return textStyle;
        }
    }
}
