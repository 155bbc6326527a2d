using System;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ViewExtractor
    {
        /// <summary>
        /// Extracts view information from a cached PowerPoint view based on the provided query.
        /// </summary>
        /// <param name="cached">The <see cref="ICachedView"/> containing the cached PowerPoint view data to extract from.</param>
        /// <param name="query">The <see cref="ViewQuery"/> specifying which view properties to extract.</param>
        /// <returns>A view object containing the extracted view information.</returns>
        public static View ExtractView(
            ICachedView cached,
            ViewQuery query)
        {

            // A null return covers three cases: no cached view, no query, or a where clause that
            // rejects the view.
            if (cached == null || query == null )
            {
                return null;
            }

            CompiledViewWhere compiledWhere = CompiledViewWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return new View()
            {
                Type = query.Type == true ? cached.Type : (Core.Schema.Enums.ViewType?)null,
                ActiveSlideId = query.ActiveSlideId == true ? cached.ActiveSlideId : (int?)null,
                Zoom = query.Zoom == true ? cached.Zoom : (int?)null,
                ActiveSlide = SlidesExtractor.ExtractSlide(cached.ActiveSlide, query.ActiveSlide)
            };
        }
    }
}
