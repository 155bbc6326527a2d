namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;
    using System.Collections.Generic;

    /// <summary>
    /// PresentationRuntime
    /// </summary>
    public partial class PresentationRuntime {

        /// <summary>
        /// Saved
        /// </summary>
        public Boolean? Saved { get; set; }
        /// <summary>
        /// ReadOnly
        /// </summary>
        public Boolean? ReadOnly { get; set; }
        /// <summary>
        /// Application
        /// </summary>
        public Application Application { get; set; }
        /// <summary>
        /// Windows
        /// </summary>
        public IList<Window> Windows { get; set; }
        /// <summary>
        /// SlideShowWindow
        /// </summary>
        public SlideShowWindow SlideShowWindow { get; set; }
    }
}
