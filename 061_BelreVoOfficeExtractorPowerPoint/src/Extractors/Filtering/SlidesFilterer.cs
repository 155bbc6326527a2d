using System.Collections.Generic;
using System.Linq;
using Office = Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering
{
    /// <summary>
    /// Filters slides based on ExtractorFilterOptions.IncludeSlideRanges.
    /// </summary>
    internal static class SlidesFilterer
    {
        /// <summary>
        /// Lazily filters slides from a collection, yielding only slides that should be extracted.
        /// </summary>
        /// <param name="slides">The collection of slides to filter.</param>
        /// <param name="options">The extractor filter options to apply.</param>
        /// <returns>An enumerable containing only the slides that should be extracted.</returns>
        public static IEnumerable<Office.Slide> Filter(Office.Slides slides, ExtractorFilterOptions? options)
        {
            // The count is read once, before iteration, and passed to range checks, which need it
            // for position-based ranges.
            int? totalSlideCount = ComSafeAccessor.TryGetAsNullable<int>(() => slides.Count);
            if (totalSlideCount == null)
            {
                // If the count cannot be read, no slides are yielded at all, even when no ranges
                // are set.
                yield break;
            }

            // The index is zero-based and counts every enumerated slide, so it keeps advancing
            // over slides that are skipped.
            int slideIndex = 0;
            foreach (Office.Slide slide in slides)
            {
                if (ShouldIncludeSlide(slide, slideIndex, totalSlideCount.Value, options))
                {
                    yield return slide;
                }
                slideIndex++;
            }
        }

        /// <summary>
        /// Determines whether a slide should be included based on the filter options.
        /// </summary>
        private static bool ShouldIncludeSlide(Office.Slide slide, int slideIndex, int totalSlideCount, ExtractorFilterOptions? options)
        {
            // If no range filtering is specified, include all slides
            if (options?.IncludeSlideRanges == null)
            {
                // A null options value also includes every slide.
                return true;
            }

            // Check if the slide matches any of the specified ranges
            string? slideId = ComSafeAccessor.TryGetAsNullable<int>(() => slide.SlideID)?.ToString() ?? null;
            // A slide whose ID cannot be read is dropped even when the range that would match it
            // is position-based.
            if (slideId == null)
            {
                return false;
            }

            // Ranges are OR-ed together, so a slide is kept if any one range matches. Each range
            // is matched by ID or by position according to its own flag. An empty range list
            // matches nothing and drops every slide.
            return options.IncludeSlideRanges.Any(range =>
                range.IsIdBased ? range.HasSlideId(slideId) : range.ContainsIndex(slideIndex, totalSlideCount));
        }
    }
}
