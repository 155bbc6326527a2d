/*
 * Maps the presentation's cached font list to PresentationFont results, keeping only fonts that
 * pass the query's filter and copying Name and Embedded when requested.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PresentationFontsExtractor
    {
        public static IList<PresentationFont>? ExtractFonts(IReadOnlyList<ICachedPresentationFont>? cached, PresentationFontsQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledPresentationFontWhere.From(query.Where);
            // Source order is kept, and a list where no font matches gives an empty list rather
            // than null; null comes back only for a missing list or query.
            return cached
                .Where(f => compiledWhere == null || compiledWhere.Matches(f))
                .Select(f => new PresentationFont
                {
                    Name = query.Name == true ? f.Name : null,
                    Embedded = query.Embedded == true ? f.Embedded : null
                })
                .ToList();
        }
    }
}
