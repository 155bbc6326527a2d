namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// SlideShowSettings
    /// </summary>
    public partial class SlideShowSettings {

        /// <summary>
        /// AdvanceMode
        /// </summary>
        public SlideShowAdvanceMode? AdvanceMode { get; set; }
        /// <summary>
        /// LoopUntilStopped
        /// </summary>
        public Boolean? LoopUntilStopped { get; set; }
        /// <summary>
        /// ShowType
        /// </summary>
        public SlideShowType? ShowType { get; set; }
        /// <summary>
        /// ShowWithAnimation
        /// </summary>
        public Boolean? ShowWithAnimation { get; set; }
        /// <summary>
        /// ShowWithNarration
        /// </summary>
        public Boolean? ShowWithNarration { get; set; }
        /// <summary>
        /// StartingSlide
        /// </summary>
        public Int32? StartingSlide { get; set; }
        /// <summary>
        /// EndingSlide
        /// </summary>
        public Int32? EndingSlide { get; set; }
        /// <summary>
        /// RangeType
        /// </summary>
        public SlideShowRangeType? RangeType { get; set; }
    }
}
