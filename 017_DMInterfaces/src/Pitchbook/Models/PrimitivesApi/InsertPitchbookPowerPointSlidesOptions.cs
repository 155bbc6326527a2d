using DMInterfaces.Pitchbook;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Options and placeholders to use when inserting PowerPoint slide.
    /// </summary>
    public class InsertPitchbookPowerPointSlidesOptions
    {
        /// <summary>
        /// Gets a value indicating whether inserting PowerPoint slides should be grouped elements.
        /// </summary>
        public bool ShouldGroupContent { get; }

        /// <summary>
        /// Gets unique ID of the placeholder to use when inserting PowerPoint slides.
        /// </summary>
        public ShapeRef PlaceholderShapeRef { get; }

        /// <summary>
        /// Gets a value indicating whether the placeholder should be deleted after insert is successful.
        /// </summary>
        public bool ShouldDeletePlaceholder { get; }

        /// <summary>
        /// Nullable flags let callers omit values: null grouping becomes true, null delete becomes
        /// false, so (null, ref, null) groups and keeps the placeholder.
        /// </summary>
        public InsertPitchbookPowerPointSlidesOptions(bool? shouldGroupContent, ShapeRef placeholderShapeRef, bool? shouldDeletePlaceholder)
        {
            ShouldGroupContent = shouldGroupContent ?? true;
            // Not checked for null; a null reference means no placeholder was given.
            PlaceholderShapeRef = placeholderShapeRef;
            ShouldDeletePlaceholder = shouldDeletePlaceholder ?? false;
        }
    }
}
