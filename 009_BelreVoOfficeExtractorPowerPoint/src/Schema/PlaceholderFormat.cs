namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// PlaceholderFormat
    /// </summary>
    public partial class PlaceholderFormat {

        /// <summary>
        /// ContainedType
        /// </summary>
        public ShapeType? ContainedType { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// Type
        /// </summary>
        public PlaceholderType? Type { get; set; }
    }
}
