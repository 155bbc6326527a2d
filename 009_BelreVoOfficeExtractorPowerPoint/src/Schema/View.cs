namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// View
    /// </summary>
    public partial class View {

        /// <summary>
        /// Type
        /// </summary>
        public ViewType? Type { get; set; }
        /// <summary>
        /// ActiveSlideId
        /// </summary>
        public Int32? ActiveSlideId { get; set; }
        /// <summary>
        /// Zoom
        /// </summary>
        public Int32? Zoom { get; set; }
    }
}
