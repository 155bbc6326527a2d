/*
 * Builds the TextStyles result by filtering the cached set as a whole and then extracting its
 * title, body and default styles through TextStyleExtractor, each with its own sub-query.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class TextStylesExtractor
    {
        internal static TextStyles? ExtractTextStyles(ICachedTextStyles? cached, TextStylesQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledTextStylesWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // Each slot is filtered independently: if the body style fails its filter or Body is
            // not queried, Body is null while Title and Default can still be filled.
            var textStyles = new TextStyles
            {
                Title = TextStyleExtractor.ExtractTextStyle(cached.Title, query.Title),
                Body = TextStyleExtractor.ExtractTextStyle(cached.Body, query.Body),
                Default = TextStyleExtractor.ExtractTextStyle(cached.Default, query.Default)
            };
            return textStyles;
        }
    }
}
