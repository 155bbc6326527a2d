using DMInterfaces.Pitchbook;

namespace DMInterfaces.Pitchbook.Models
{
    /// <summary>
    /// Options and placeholders to use when inserting PowerPoint slide.
    /// </summary>
    public class InsertPitchbookPowerPointSlidesOptions
    {
        /// <summary>
        /// Placeholder to be used when inserting PowerPoint slides
        /// </summary>
        public IPowerPointShapeInfo Placeholder { get; }

        /// <summary>
        /// Whether inserted content is grouped; the constructor defaults it to true when the
        /// argument is omitted.
        /// </summary>
        public bool ShouldGroupElements { get; }

        /// <summary>
        /// Flag to delete the placeholder if insert is successful
        /// </summary>
        public bool ShouldDeletePlaceholder { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="placeholder">Placeholder to be used when inserting PowerPoint slides.</param>
        /// <param name="shouldGroupElements">Flag to determine group elements when inserting. Defaults to true if not set.</param>
        /// <param name="shouldDeletePlaceholder">Delete placeholder when inserting PowerPoint slides. Defaults to false if not set.</param>
        public InsertPitchbookPowerPointSlidesOptions(IPowerPointShapeInfo placeholder = null, bool shouldGroupElements = true, bool shouldDeletePlaceholder = false)
        {
            // A null placeholder is accepted and stored as is; callers must handle the
            // no-placeholder case.
            Placeholder = placeholder;
            ShouldGroupElements = shouldGroupElements;
            // Defaults to false, so the placeholder is kept unless the caller opts in.
            ShouldDeletePlaceholder = shouldDeletePlaceholder;
        }
    }
}
