/*
 * Turns a cached application into an output Application, keeping only the fields the query asks
 * for. A null cache or query, or an application that the compiled where clause rejects, yields
 * null. The active and open presentations are passed to ExtractedPresentationRefExtractor instead
 * of being built in full here.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ApplicationExtractor
    {
        public static Application ExtractApplication(
            ICachedApplication cached,
            ApplicationQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledApplicationWhere compiledWhere = CompiledApplicationWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            // Version is copied only when the query's Version flag is true, and GetValueOrDefault
            // treats a null flag as false.
            return new Application
            {
                Version = query.Version.GetValueOrDefault() ? cached.Version : null,
                ActivePresentation = ExtractedPresentationRefExtractor.ExtractRef(cached.ActivePresentation, query.ActivePresentation),
                Presentations = ExtractedPresentationRefExtractor.ExtractRefs(cached.Presentations, query.Presentations)
            };
        }
    }
}
