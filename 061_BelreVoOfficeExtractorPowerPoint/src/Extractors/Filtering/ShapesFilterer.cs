using System.Collections.Generic;
using Office = Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering
{
    /// <summary>
    /// Filters document content shapes based on ExtractorFilterOptions.ShapesFilterOptions.
    /// For layout and master shapes, see LayoutShapesFilterer and MasterShapesFilterer respectively.
    /// </summary>
    internal static class ShapesFilterer
    {
        /// <summary>
        /// Lazily filters shapes from a slide, yielding only shapes that should be extracted.
        /// </summary>
        /// <param name="shapes">The collection of shapes to filter.</param>
        /// <param name="slideId">The ID of the slide containing these shapes.</param>
        /// <param name="options">The extractor filter options to apply.</param>
        /// <returns>An enumerable containing only the shapes that should be extracted.</returns>
        public static IEnumerable<Office.Shape> Filter(this Office.Shapes shapes, string slideId, ExtractorFilterOptions? options)
        {
            // This is an iterator, so shapes are filtered only as the caller enumerates them.
            foreach (Office.Shape shape in shapes)
            {
                // An unreadable ID drops the shape even when no shape filter is set, unlike the
                // layout and master filterers, which keep every shape when options are null.
                string shapeId = ComSafeAccessor.TryGetAsNullable<int>(() => shape.Id)?.ToString() ?? null;
                if (shapeId == null)
                {
                    // Shapes without a readable ID are skipped
                    continue;
                }

                // The slide ID from the caller is part of the match, so the same shape ID can be
                // kept on one slide and dropped on another.
                if (ShouldIncludeShape(slideId, shapeId, options))
                {
                    yield return shape;
                }
            }
        }

        /// <summary>
        /// Determines whether a shape should be included based on the filter options.
        /// </summary>
        private static bool ShouldIncludeShape(string slideId, string shapeId, ExtractorFilterOptions? options)
        {
            // Any missing link in this chain, whether options, slide filter or shape filter, means
            // no shape filtering applies.
            ShapesFilterOptions? shapesFilter = options?.SlidesFilter?.Shapes;
            if (shapesFilter == null)
            {
                // Every shape that reached this point already has a readable ID.
                return true;
            }

            // Check slide/shape filtering using the comprehensive ShouldExtractShape method
            return shapesFilter.ShouldExtractShape(slideId, shapeId);
        }
    }
}
