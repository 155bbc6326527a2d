namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// Run
    /// </summary>
    public partial class Run {

        /// <summary>
        /// Text
        /// </summary>
        public String Text { get; set; }
        /// <summary>
        /// Start
        /// </summary>
        public Int32? Start { get; set; }
        /// <summary>
        /// Length
        /// </summary>
        public Int32? Length { get; set; }
        /// <summary>
        /// RunFormat
        /// </summary>
        public RunFormat RunFormat { get; set; }
    }
}
