/*
 * Text frame orientations numbered from 0; Horizontal is the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// TextFrameFormat.Orientation.
    /// </summary>
    public enum TextOrientation
    {
        Horizontal,
        Vertical,
        VerticalFarEast,
        Upward,
        /// <summary>
        /// Mixed is 4, between Upward and Downward.
        /// </summary>
        Mixed,
        Downward,
        HorizontalRotatedFarEast,
        None
    }
}
