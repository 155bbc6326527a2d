namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// PageSetup
    /// </summary>
    public partial class PageSetup {

        /// <summary>
        /// FirstSlideNumber
        /// </summary>
        public Int32? FirstSlideNumber { get; set; }
        /// <summary>
        /// NotesOrientation
        /// </summary>
        public Orientation? NotesOrientation { get; set; }
        /// <summary>
        /// SlideOrientation
        /// </summary>
        public Orientation? SlideOrientation { get; set; }
        /// <summary>
        /// SlideHeight
        /// </summary>
        public Single? SlideHeight { get; set; }
        /// <summary>
        /// SlideWidth
        /// </summary>
        public Single? SlideWidth { get; set; }
        /// <summary>
        /// SlideSize
        /// </summary>
        public SlideSizeType? SlideSize { get; set; }
    }
}
