namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;

    /// <summary>
    /// Presentation file source
    /// </summary>
    public partial class ExtractedPresentationRef {

        /// <summary>
        /// File path
        /// </summary>
        public String FullName { get; set; }
    }
}
