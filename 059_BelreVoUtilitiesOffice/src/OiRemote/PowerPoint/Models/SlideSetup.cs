namespace BelreVo.Utilities.Office.OiRemote.PowerPoint.Models
{
    /// <summary>
    /// Represents PowerPoint slide setup properties.
    /// </summary>
    public class SlideSetup
    {
        /// <summary>
        /// Initial slide number for the presentation.
        /// </summary>
        public int? FirstSlideNumber { get; }

        /// <summary>
        /// Slide height, in points.
        /// </summary>
        public float Height { get; }

        /// <summary>
        /// Slide width, in points.
        /// </summary>
        public float Width { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="SlideSetup"/> class.
        /// </summary>
        /// <param name="firstSlideNumber">Initial slide number for the presentation.</param>
        /// <param name="height">Slide height, in points.</param>
        /// <param name="width">Slide width, in points.</param>
        public SlideSetup(int? firstSlideNumber, float height, float width)
        {
            // A null first slide number is kept as null rather than defaulting to 1, so callers
            // can tell an unknown value from a real one. Height and width are stored as given with
            // no range check.
            FirstSlideNumber = firstSlideNumber;
            Height = height;
            Width = width;
        }
    }
}
