/*
 * Maps cached presentation references to schema ExtractedPresentationRef objects, one at a time or
 * as a list. Each path first compiles the query's Where filter and skips references it rejects.
 * BuildRef then copies FullName and OpenPresentationId only when their query flags are true.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ExtractedPresentationRefExtractor
    {

        /// <summary>
        /// Gives null for missing input or for a reference the filter rejects. Otherwise it returns
        /// a new object holding only the requested fields.
        /// </summary>
        public static ExtractedPresentationRef ExtractRef(ICachedExtractedPresentationRef cached, ExtractedPresentationRefQuery query)
        {

            if (cached == null || query == null )
            {
                return null;
            }

            CompiledExtractedPresentationRefWhere compiledWhere = CompiledExtractedPresentationRefWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return BuildRef(cached, query);
        }

        /// <summary>
        /// Returns null when the list or query is null, and an empty list when no reference passes
        /// the filter. The order of the source list is kept.
        /// </summary>
        public static IList<ExtractedPresentationRef> ExtractRefs(IReadOnlyList<ICachedExtractedPresentationRef> cachedRefs, ExtractedPresentationRefQuery query)
        {

            if (cachedRefs == null || query == null )
            {
                return null;
            }

            CompiledExtractedPresentationRefWhere compiledWhere = CompiledExtractedPresentationRefWhere.From(query.Where);

            return cachedRefs.Where(cachedRef => compiledWhere == null || compiledWhere.Matches(cachedRef))
                             .Select(cachedRef => BuildRef(cachedRef, query))
                             .ToList();
        }

        private static ExtractedPresentationRef BuildRef(ICachedExtractedPresentationRef cached, ExtractedPresentationRefQuery query)
        {
            // A flag that is null or false leaves the matching property null, so an unrequested
            // field looks the same as an absent value.
            return new ExtractedPresentationRef()
            {
                FullName = query.FullName == true ? cached.FullName : null,
                OpenPresentationId = query.OpenPresentationId == true ? cached.OpenPresentationId : null
            };
        }
    }
}
