namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// TextStyleLevel
    /// </summary>
    public partial class TextStyleLevel {

        /// <summary>
        /// Level
        /// </summary>
        public Int32? Level { get; set; }
        /// <summary>
        /// ParagraphFormat
        /// </summary>
        public ParagraphFormat ParagraphFormat { get; set; }
        /// <summary>
        /// Font
        /// </summary>
        public Font Font { get; set; }
    }
}
