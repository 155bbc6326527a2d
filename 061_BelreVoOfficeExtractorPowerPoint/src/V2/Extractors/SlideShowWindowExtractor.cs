using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SlideShowWindowExtractor
    {
        /// <summary>
        /// Extracts slide show window information from a cached PowerPoint slide show window based on the provided query.
        /// </summary>
        /// <param name="cached">The <see cref="ICachedSlideShowWindow"/> containing the cached PowerPoint slide show window data to extract from.</param>
        /// <param name="query">The <see cref="SlideShowWindowQuery"/> specifying which slide show window properties to extract.</param>
        /// <returns>A slide show window object containing the extracted slide show window information.</returns>
        public static SlideShowWindow ExtractSlideShowWindow(
            ICachedSlideShowWindow cached,
            SlideShowWindowQuery query)
        {

            // Returns null for a missing window, a missing query, or a window that fails the where
            // clause.
            if (cached == null || query == null )
            {
                return null;
            }

            CompiledSlideShowWindowWhere compiledWhere = CompiledSlideShowWindowWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return new SlideShowWindow()
            {
                Active = query.Active == true ? cached.Active : (bool?)null,
                IsFullScreen = query.IsFullScreen == true ? cached.IsFullScreen : (bool?)null,
                Width = query.Width == true ? cached.Width : (float?)null,
                Height = query.Height == true ? cached.Height : (float?)null,
                Top = query.Top == true ? cached.Top : (float?)null,
                Left = query.Left == true ? cached.Left : (float?)null,
                View = SlideShowViewExtractor.ExtractSlideShowView(cached.View, query.View)
            };
        }
    }
}
