namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// TextFrameFormat
    /// </summary>
    public partial class TextFrameFormat {

        /// <summary>
        /// AutoSize
        /// </summary>
        public AutoSize? AutoSize { get; set; }
        /// <summary>
        /// MarginBottom
        /// </summary>
        public Single? MarginBottom { get; set; }
        /// <summary>
        /// MarginLeft
        /// </summary>
        public Single? MarginLeft { get; set; }
        /// <summary>
        /// MarginRight
        /// </summary>
        public Single? MarginRight { get; set; }
        /// <summary>
        /// MarginTop
        /// </summary>
        public Single? MarginTop { get; set; }
        /// <summary>
        /// Orientation
        /// </summary>
        public TextOrientation? Orientation { get; set; }
        /// <summary>
        /// VerticalAnchor
        /// </summary>
        public VerticalAnchor? VerticalAnchor { get; set; }
        /// <summary>
        /// WordWrap
        /// </summary>
        public Boolean? WordWrap { get; set; }
        /// <summary>
        /// BoundLeft
        /// </summary>
        public Single? BoundLeft { get; set; }
        /// <summary>
        /// BoundTop
        /// </summary>
        public Single? BoundTop { get; set; }
        /// <summary>
        /// BoundHeight
        /// </summary>
        public Single? BoundHeight { get; set; }
        /// <summary>
        /// BoundWidth
        /// </summary>
        public Single? BoundWidth { get; set; }
    }
}
