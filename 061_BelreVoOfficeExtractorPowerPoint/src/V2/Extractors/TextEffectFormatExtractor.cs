/*
 * Reads the requested text-effect settings, such as bold, italic, tracking, kerning, size and font
 * name, out of a cached text effect format. The query's filter applies to the whole format, so a
 * rejected format yields null rather than a partly filled object.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class TextEffectFormatExtractor
    {
        internal static TextEffectFormat? ExtractTextEffectFormat(ICachedTextEffectFormat? cached, TextEffectFormatQuery? query)
        {
            // No filter is compiled when source or query is missing.
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledTextEffectFormatWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // With only FontSize = true and FontName = true, the result holds those two cached
            // values and six nulls.
            var textEffectFormat = new TextEffectFormat
            {
                FontBold = query.FontBold == true ? cached.FontBold : null,
                FontItalic = query.FontItalic == true ? cached.FontItalic : null,
                Tracking = query.Tracking == true ? cached.Tracking : null,
                RotatedChars = query.RotatedChars == true ? cached.RotatedChars : null,
                NormalizedHeight = query.NormalizedHeight == true ? cached.NormalizedHeight : null,
                KernedPairs = query.KernedPairs == true ? cached.KernedPairs : null,
                FontSize = query.FontSize == true ? cached.FontSize : null,
                FontName = query.FontName == true ? cached.FontName : null
            };
            return textEffectFormat;
        }
    }
}
