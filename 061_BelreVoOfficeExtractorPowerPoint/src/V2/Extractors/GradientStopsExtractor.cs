/*
 * Maps a cached list of gradient stops to new GradientStop results, filtering each stop by the
 * query's compiled Where and copying only the requested fields.
 */
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    #region Using Directives

    using PowerPoint.Core.V2.Schema;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
    using PowerPoint.OfficeInterop.V2.Querying.Queries;
    using System.Linq;

    #endregion

    public static class GradientStopsExtractor
    {
        internal static IList<GradientStop> ExtractGradientStops(IReadOnlyList<ICachedGradientStop> cached, GradientStopsQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            // Unlike the single-object extractors, a failing filter drops only that stop, not the
            // whole list. A null compiled filter keeps every stop, and if none match, the result
            // is an empty list rather than null.
            var compiledWhere = CompiledGradientStopWhere.From(query.Where);

            // ToList runs the filter and mapping immediately, so callers get a materialised list
            // rather than a lazy sequence over the cached stops.
            return cached.Where(gs => compiledWhere == null || compiledWhere.Matches(gs)).Select(gs =>
            {
                var gradientStop = new GradientStop();
                gradientStop.Position = query.Position == true ? gs.Position : default(float?);
                gradientStop.Transparency = query.Transparency == true ? gs.Transparency : default(float?);
                gradientStop.Color = ColorFormatExtractor.ExtractColorFormat(gs.Color, query.Color);

                return gradientStop;
            }).ToList();
        }
    }
}
