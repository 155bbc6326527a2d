/*
 * Projects a cached callout into a Callout result, copying only the properties the query asks for.
 * A null source or query, or a source rejected by the query's filter, yields null instead of an
 * object, so callers cannot tell an absent callout from a filtered-out one.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class CalloutExtractor
    {
        internal static Callout? ExtractCallout(ICachedCallout? cached, CalloutQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            // A null compiled filter disables filtering, so every callout passes.
            var compiledWhere = CompiledCalloutWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // Each flag is a nullable bool compared with true: with Angle = true and Gap left
            // null, the result carries the cached Angle and a null Gap.
            var callout = new Callout
            {
                Accent = query.Accent == true ? cached.Accent : null,
                Angle = query.Angle == true ? cached.Angle : null,
                AutoAttach = query.AutoAttach == true ? cached.AutoAttach : null,
                AutoLength = query.AutoLength == true ? cached.AutoLength : null,
                Border = query.Border == true ? cached.Border : null,
                Drop = query.Drop == true ? cached.Drop : null,
                DropType = query.DropType == true ? cached.DropType : null,
                Gap = query.Gap == true ? cached.Gap : null,
                Length = query.Length == true ? cached.Length : null,
                Type = query.Type == true ? cached.Type : null
            };
            return callout;
        }
    }
}
