/*
 * How a slide show advances; ppSlideShowManualAdvance is 0 and the default, ppSlideShowAdvNone is
 * 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// SlideShowSettings.AdvanceMode.
    /// </summary>
    public enum SlideShowAdvanceMode
    {
        ppSlideShowManualAdvance,
        ppSlideShowUseSlideTimings,
        ppSlideShowRehearseNewTimings,
        ppSlideShowAdvNone
    }
}
