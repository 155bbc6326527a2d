namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// RunFormat
    /// </summary>
    public partial class RunFormat {

        /// <summary>
        /// Font
        /// </summary>
        public Font Font { get; set; }
        /// <summary>
        /// LanguageID
        /// </summary>
        public String LanguageID { get; set; }
    }
}
