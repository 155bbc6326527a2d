namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// ShadowFormat
    /// </summary>
    public partial class ShadowFormat {

        /// <summary>
        /// Blur
        /// </summary>
        public Single? Blur { get; set; }
        /// <summary>
        /// RotateWithShape
        /// </summary>
        public Boolean? RotateWithShape { get; set; }
        /// <summary>
        /// Transparency
        /// </summary>
        public Single? Transparency { get; set; }
        /// <summary>
        /// OffsetX
        /// </summary>
        public Single? OffsetX { get; set; }
        /// <summary>
        /// OffsetY
        /// </summary>
        public Single? OffsetY { get; set; }
        /// <summary>
        /// Size
        /// </summary>
        public Single? Size { get; set; }
        /// <summary>
        /// Visible
        /// </summary>
        public Boolean? Visible { get; set; }
        /// <summary>
        /// Obscured
        /// </summary>
        public Boolean? Obscured { get; set; }
        /// <summary>
        /// Type
        /// </summary>
        public ShadowType? Type { get; set; }
        /// <summary>
        /// ForeColor
        /// </summary>
        public ColorFormat ForeColor { get; set; }
        /// <summary>
        /// Style
        /// </summary>
        public ShadowStyle? Style { get; set; }
    }
}
