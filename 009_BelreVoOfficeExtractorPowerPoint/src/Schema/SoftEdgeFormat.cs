namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// SoftEdgeFormat
    /// </summary>
    public partial class SoftEdgeFormat {

        /// <summary>
        /// Radius
        /// </summary>
        public Single? Radius { get; set; }
        /// <summary>
        /// Type
        /// </summary>
        public SoftEdgeType? Type { get; set; }
    }
}
