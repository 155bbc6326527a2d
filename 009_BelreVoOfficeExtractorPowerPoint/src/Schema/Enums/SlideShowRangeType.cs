/*
 * Which slides a show covers; ppShowAll is 0 and the default, ppShowRangeTypeNone is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// SlideShowSettings.RangeType.
    /// </summary>
    public enum SlideShowRangeType
    {
        ppShowAll,
        ppShowNamedSlideShow,
        ppShowSlideRange,
        ppShowRangeTypeNone
    }
}
