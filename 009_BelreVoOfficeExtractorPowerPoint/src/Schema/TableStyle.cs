namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// TableStyle
    /// </summary>
    public partial class TableStyle {

        /// <summary>
        /// ID
        /// </summary>
        public String Id { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
    }
}
