namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// SlideShowView
    /// </summary>
    public partial class SlideShowView {

        /// <summary>
        /// State
        /// </summary>
        public SlideShowState? State { get; set; }
        /// <summary>
        /// CurrentShowPosition
        /// </summary>
        public Int32? CurrentShowPosition { get; set; }
        /// <summary>
        /// ActiveSlideId
        /// </summary>
        public Int32? ActiveSlideId { get; set; }
        /// <summary>
        /// Zoom
        /// </summary>
        public Int32? Zoom { get; set; }
        /// <summary>
        /// SlideShowName
        /// </summary>
        public String SlideShowName { get; set; }
        /// <summary>
        /// MediaControlsVisible
        /// </summary>
        public Boolean? MediaControlsVisible { get; set; }
    }
}
