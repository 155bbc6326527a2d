namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;
    using System.Collections.Generic;

    /// <summary>
    /// TextFrame
    /// </summary>
    public partial class TextFrame {

        /// <summary>
        /// HasText
        /// </summary>
        public Boolean? HasText { get; set; }
        /// <summary>
        /// Language
        /// </summary>
        public String Language { get; set; }
        /// <summary>
        /// TextFrameFormat
        /// </summary>
        public TextFrameFormat TextFrameFormat { get; set; }
        /// <summary>
        /// Text
        /// </summary>
        public String Text { get; set; }
        /// <summary>
        /// Paragraphs
        /// </summary>
        public IList<Paragraph> Paragraphs { get; set; }
        /// <summary>
        /// Length
        /// </summary>
        public Int32? Length { get; set; }
    }
}
