namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Paragraph
    /// </summary>
    public partial class Paragraph {

        /// <summary>
        /// Length
        /// </summary>
        public Int32? Length { get; set; }
        /// <summary>
        /// ParagraphFormat
        /// </summary>
        public ParagraphFormat ParagraphFormat { get; set; }
        /// <summary>
        /// Text
        /// </summary>
        public String Text { get; set; }
        /// <summary>
        /// Start
        /// </summary>
        public Int32? Start { get; set; }
        /// <summary>
        /// Runs
        /// </summary>
        public IList<Run> Runs { get; set; }
    }
}
