/*
 * Vertical text anchors; Top is 0 and the default, Mixed is 5 and None is 6.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// TextFrameFormat.VerticalAnchor.
    /// </summary>
    public enum VerticalAnchor
    {
        Top,
        Middle,
        Bottom,
        BottomBaseline,
        TopBaseline,
        Mixed,
        None
    }
}
