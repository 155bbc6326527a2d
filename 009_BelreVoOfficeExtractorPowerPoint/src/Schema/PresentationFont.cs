namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// PresentationFont
    /// </summary>
    public partial class PresentationFont {

        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// Embedded
        /// </summary>
        public Boolean? Embedded { get; set; }
    }
}
