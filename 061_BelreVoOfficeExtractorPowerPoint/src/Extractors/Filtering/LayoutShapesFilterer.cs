using System.Collections.Generic;
using Office = Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering
{
    /// <summary>
    /// Filters custom layout shapes based on LayoutShapesFilterOptions.
    /// Separate from ShapesFilterer to allow different semantics and shape types.
    /// </summary>
    internal static class LayoutShapesFilterer
    {
        /// <summary>
        /// Lazily filters layout shapes, yielding only shapes that should be extracted.
        /// </summary>
        /// <param name="shapes">The collection of layout shapes to filter.</param>
        /// <param name="layoutName">The name of the layout containing these shapes (for filtering purposes).</param>
        /// <param name="options">The layout shapes filter options to apply. If null, all shapes are included.</param>
        /// <returns>An enumerable containing only the shapes that should be extracted.</returns>
        public static IEnumerable<Office.Shape> Filter(Office.Shapes shapes, string layoutName, LayoutShapesFilterOptions? options)
        {
            // The whole method is an iterator, so nothing is read from the COM collection until
            // the caller enumerates, and each pass re-reads shape IDs.
            foreach (Office.Shape shape in shapes)
            {
                // With null options every shape is yielded, including ones whose ID cannot be
                // read.
                if (options == null)
                {
                    // No filtering applied - include all shapes
                    yield return shape;
                    continue;
                }

                // Get the shape ID as a string for filtering
                string? shapeId = ComSafeAccessor.TryGetAsNullable<int>(() => shape.Id)?.ToString();
                // Once options are given, a shape whose ID cannot be read is dropped rather than
                // passed through, because matching needs the ID.
                if (shapeId == null)
                {
                    // Shape ID is required for filtering - can't extract shape without ID
                    continue;
                }

                // Check if this shape should be extracted based on layout name and shape ID
                if (options.ShouldExtractShape(layoutName, shapeId))
                {
                    // The decision uses both the layout name passed by the caller and the shape
                    // ID, so the same ID can be kept under one layout and dropped under another.
                    yield return shape;
                }
            }
        }
    }
}
