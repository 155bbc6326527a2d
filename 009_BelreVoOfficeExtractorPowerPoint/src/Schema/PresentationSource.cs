namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// PresentationSource
    /// </summary>
    public partial class PresentationSource {

        /// <summary>
        /// FullName
        /// </summary>
        public String FullName { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// Path
        /// </summary>
        public String Path { get; set; }
    }
}
