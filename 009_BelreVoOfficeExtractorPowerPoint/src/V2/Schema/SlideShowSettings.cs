/*
 * Slide show settings: advance mode, show and range types, looping, animation and narration flags,
 * and start and end slide values.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    public class SlideShowSettings
    {
        public SlideShowAdvanceMode? AdvanceMode { get; set; }
        public bool? LoopUntilStopped { get; set; }
        public SlideShowType? ShowType { get; set; }
        public bool? ShowWithAnimation { get; set; }
        public bool? ShowWithNarration { get; set; }
        /// <summary>
        /// No order between StartingSlide and EndingSlide is checked.
        /// </summary>
        public int? StartingSlide { get; set; }
        public int? EndingSlide { get; set; }
        public SlideShowRangeType? RangeType { get; set; }
    }
}
