namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// Section
    /// </summary>
    public partial class Section {

        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// FirstSlideIndex
        /// </summary>
        public Int32? FirstSlideIndex { get; set; }
        /// <summary>
        /// SlidesCount
        /// </summary>
        public Int32? SlidesCount { get; set; }
    }
}
