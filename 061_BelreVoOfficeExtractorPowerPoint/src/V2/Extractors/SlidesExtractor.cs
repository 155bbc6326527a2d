/*
 * Builds output slides from cached slides and fills each kept slide's fields from query flags and
 * nested extractors. Slides are filtered first by position and then by content through a compiled
 * Where. ExtractSlides handles a whole list and records each slide's zero-based position.
 * ExtractSlide handles one slide reached from elsewhere, such as a shape's parent slide, where no
 * position is known. Both build their result through BuildSlide.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SlidesExtractor
    {
        public static IList<Slide> ExtractSlides(
            IReadOnlyList<ICachedSlide> slides,
            SlidesQuery slidesQuery)
        {
            if (slidesQuery == null)
                return null;

            if (slides == null)
                return null;

            // Compiled once for the whole list; a null result means every slide is kept.
            var compiledSlideWhere = CompiledSlideWhere.From(slidesQuery.Where);
            var filteredSlides = new List<Slide>();

            for (var i = 0; i < slides.Count; i++)
            {
                // The position test runs before the slide is fetched, so slides excluded by index
                // are never read. Here i is the zero-based position in the input list, not the
                // slide's SlideNumber.
                if (compiledSlideWhere != null && !compiledSlideWhere.MatchesIndex(i))
                    continue;

                var cachedSlide = slides[i];
                if (compiledSlideWhere != null && !compiledSlideWhere.Matches(cachedSlide))
                    continue;

                // The position is passed on to BuildSlide. With the Index flag true, the slide at
                // position 2 reports Index 2 even when earlier slides were filtered out.
                filteredSlides.Add(BuildSlide(cachedSlide, slidesQuery, i));
            }

            return filteredSlides;
        }

        /// <summary>
        /// Applies only the content filter and not MatchesIndex, because a lone slide has no list
        /// position; the result's Index is therefore null.
        /// </summary>
        internal static Slide ExtractSlide(ICachedSlide cached, SlidesQuery query)
        {
            if (cached == null || query == null)
                return null;

            CompiledSlideWhere compiledWhere = CompiledSlideWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
                return null;

            return BuildSlide(cached, query, null);
        }

        /// <summary>
        /// index is null when called from ExtractSlide; like the other flags, Index is filled only
        /// when slidesQuery.Index is exactly true.
        /// </summary>
        private static Slide BuildSlide(ICachedSlide cachedSlide, SlidesQuery slidesQuery, int? index)
        {
            var slide = new Slide {
                Index = slidesQuery.Index == true ? index : null,
                SlideId = slidesQuery.SlideId == true ? cachedSlide.SlideId : (int?)null,
                Name = slidesQuery.Name == true ? cachedSlide.Name : null,
                SlideNumber = slidesQuery.SlideNumber == true ? cachedSlide.SlideNumber : (int?)null,
                Layout = slidesQuery.Layout == true ? cachedSlide.Layout : (Core.Schema.Enums.SlideLayoutType?)null,
                Design = DesignsExtractor.ExtractDesign(cachedSlide.Design, slidesQuery.Design),
                CustomLayout = CustomLayoutsExtractor.ExtractCustomLayout(cachedSlide.CustomLayout, slidesQuery.CustomLayout),
                Hidden = slidesQuery.Hidden == true ? cachedSlide.Hidden : (bool?)null,
                DisplayMasterShapes = slidesQuery.DisplayMasterShapes == true ? cachedSlide.DisplayMasterShapes : (bool?)null,
                FollowMasterBackground = slidesQuery.FollowMasterBackground == true ? cachedSlide.FollowMasterBackground : (bool?)null,
                Background = FillFormatExtractor.ExtractFillFormat(cachedSlide.Background, slidesQuery.Background),
                HeadersFooters = HeadersFootersExtractor.ExtractHeadersFooters(cachedSlide.HeadersFooters, slidesQuery.HeadersFooters),
                NotesPage = NotesPageExtractor.ExtractNotesPage(cachedSlide.NotesPage, slidesQuery.NotesPage),
                Tags = TagsExtractor.ExtractTags(cachedSlide.Tags, slidesQuery.Tags),
                Shapes = ShapesExtractor.ExtractShapes(cachedSlide.Shapes, slidesQuery.Shapes)
            };
            return slide;
        }
    }
}
