/*
 * States of a slide show view; Running is 0 and the default, UknownValue is 5.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// SlideShowView.State.
    /// </summary>
    public enum SlideShowState
    {
        Running,
        Paused,
        BlackScreen,
        WhiteScreen,
        Done,
        UknownValue
    }
}
