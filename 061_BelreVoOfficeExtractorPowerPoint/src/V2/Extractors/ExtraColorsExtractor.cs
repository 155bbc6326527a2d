/*
 * Filters a cached list of extra colors through the query's compiled where clause, then maps each
 * remaining color to an ExtraColor that carries Rgb only when the query asks for it.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ExtraColorsExtractor
    {
        public static IList<ExtraColor> ExtractExtraColors(IReadOnlyList<ICachedExtraColor> cached, ExtraColorsQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledExtraColorWhere compiledWhere = CompiledExtraColorWhere.From(query.Where);

            // A null compiled clause lets every color through. Input order is kept, and an empty
            // input gives an empty list, not null.
            return cached.Where(e => compiledWhere == null || compiledWhere.Matches(e)).Select(e => new ExtraColor
            {
                Rgb = query.Rgb.GetValueOrDefault() ? e.Rgb : null
            }).ToList();
        }
    }
}
