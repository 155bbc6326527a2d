using System.Collections.Generic;
using Office = Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering
{
    /// <summary>
    /// Filters master shapes based on MasterShapesFilterOptions.
    /// Separate from ShapesFilterer to allow different semantics (e.g., ID-only filtering for masters).
    /// </summary>
    internal static class MasterShapesFilterer
    {
        /// <summary>
        /// Lazily filters master shapes, yielding only shapes that should be extracted.
        /// </summary>
        /// <param name="shapes">The collection of master shapes to filter.</param>
        /// <param name="options">The master shapes filter options to apply. If null, all shapes are included.</param>
        /// <returns>An enumerable containing only the shapes that should be extracted.</returns>
        public static IEnumerable<Office.Shape> Filter(Office.Shapes shapes, MasterShapesFilterOptions? options)
        {
            // This is an iterator, so filtering runs only as the caller enumerates, and a second
            // enumeration reads the COM shapes again.
            foreach (Office.Shape shape in shapes)
            {
                // Null options yield every shape, even ones whose ID is unreadable.
                if (options == null)
                {
                    // No filtering applied - include all shapes
                    yield return shape;
                    continue;
                }

                // Get the shape ID as a string for filtering
                string? shapeId = ComSafeAccessor.TryGetAsNullable<int>(() => shape.Id)?.ToString();
                // With options present, a shape without a readable ID is skipped instead of being
                // included by default.
                if (shapeId == null)
                {
                    // Shape ID is required for filtering - can't extract shape without ID
                    continue;
                }

                // Check if this shape should be extracted based on shape ID only (no layout name for masters)
                if (options.ShouldExtractShape(shapeId))
                {
                    // Only the shape ID is matched here, so an ID selected once applies to that ID
                    // on every master passed in.
                    yield return shape;
                }
            }
        }
    }
}
