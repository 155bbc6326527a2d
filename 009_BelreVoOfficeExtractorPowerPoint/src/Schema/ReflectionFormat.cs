namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// ReflectionFormat
    /// </summary>
    public partial class ReflectionFormat {

        /// <summary>
        /// Blur
        /// </summary>
        public Single? Blur { get; set; }
        /// <summary>
        /// Offset
        /// </summary>
        public Single? Offset { get; set; }
        /// <summary>
        /// Transparency
        /// </summary>
        public Single? Transparency { get; set; }
        /// <summary>
        /// Size
        /// </summary>
        public Single? Size { get; set; }
        /// <summary>
        /// Type
        /// </summary>
        public ReflectionType? Type { get; set; }
    }
}
