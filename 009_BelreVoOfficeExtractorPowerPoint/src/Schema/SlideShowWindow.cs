namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// SlideShowWindow
    /// </summary>
    public partial class SlideShowWindow {

        /// <summary>
        /// Active
        /// </summary>
        public Boolean? Active { get; set; }
        /// <summary>
        /// IsFullScreen
        /// </summary>
        public Boolean? IsFullScreen { get; set; }
        /// <summary>
        /// Width
        /// </summary>
        public Single? Width { get; set; }
        /// <summary>
        /// Height
        /// </summary>
        public Single? Height { get; set; }
        /// <summary>
        /// Top
        /// </summary>
        public Single? Top { get; set; }
        /// <summary>
        /// Left
        /// </summary>
        public Single? Left { get; set; }
        /// <summary>
        /// View
        /// </summary>
        public SlideShowView View { get; set; }
    }
}
