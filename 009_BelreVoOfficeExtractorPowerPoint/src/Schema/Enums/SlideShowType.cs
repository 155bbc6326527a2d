/*
 * How a slide show is presented; ppShowTypeSpeaker is 0 and the default, ppShowTypeNone is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// SlideShowSettings.ShowType.
    /// </summary>
    public enum SlideShowType
    {
        ppShowTypeSpeaker,
        ppShowTypeWindow,
        ppShowTypeKiosk,
        ppShowTypeNone
    }
}
