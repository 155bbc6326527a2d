using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SlideShowViewExtractor
    {
        /// <summary>
        /// Extracts slide show view information from a cached PowerPoint slide show view based on the provided query.
        /// </summary>
        /// <param name="cached">The <see cref="ICachedSlideShowView"/> containing the cached PowerPoint slide show view data to extract from.</param>
        /// <param name="query">The <see cref="SlideShowViewQuery"/> specifying which slide show view properties to extract.</param>
        /// <returns>A slide show view object containing the extracted slide show view information.</returns>
        public static SlideShowView ExtractSlideShowView(
            ICachedSlideShowView cached,
            SlideShowViewQuery query)
        {

            // Returns null for a missing view, a missing query, or a view rejected by the where
            // clause.
            if (cached == null || query == null )
            {
                return null;
            }

            CompiledSlideShowViewWhere compiledWhere = CompiledSlideShowViewWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return new SlideShowView()
            {
                State = query.State == true ? cached.State : (Core.Schema.Enums.SlideShowState?)null,
                CurrentShowPosition = query.CurrentShowPosition == true ? cached.CurrentShowPosition : (int?)null,
                ActiveSlideId = query.ActiveSlideId == true ? cached.ActiveSlideId : (int?)null,
                Zoom = query.Zoom == true ? cached.Zoom : (int?)null,
                SlideShowName = query.SlideShowName == true ? cached.SlideShowName : null,
                MediaControlsVisible = query.MediaControlsVisible == true ? cached.MediaControlsVisible : (bool?)null
            };
        }
    }
}
