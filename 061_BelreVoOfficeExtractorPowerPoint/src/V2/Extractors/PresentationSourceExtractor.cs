/*
 * Copies a presentation's full name and path into a PresentationSource, each only when its query
 * flag is true.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PresentationSourceExtractor
    {
        public static PresentationSource ExtractPresentationSource(ICachedPresentationSource cached, PresentationSourceQuery sourceQuery)
        {
            // A null query or cache returns null before the where clause is compiled. A compiled
            // clause that rejects the source also returns null, while a null compiled clause
            // accepts it.
            if (sourceQuery == null || cached == null) return null;

            CompiledPresentationSourceWhere compiledWhere = CompiledPresentationSourceWhere.From(sourceQuery.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            return new PresentationSource
            {
                FullName = sourceQuery.FullName.GetValueOrDefault() ? cached.FullName : null,
                Path = sourceQuery.Path.GetValueOrDefault() ? cached.Path : null
            };
        }
    }
}
