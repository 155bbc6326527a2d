namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Slide
    /// </summary>
    public partial class Slide {

        /// <summary>
        /// SlideId
        /// </summary>
        public Int32? SlideId { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public String Name { get; set; }
        /// <summary>
        /// SlideNumber
        /// </summary>
        public Int32? SlideNumber { get; set; }
        /// <summary>
        /// Tags
        /// </summary>
        public IDictionary<String, String> Tags { get; set; }
        /// <summary>
        /// Layout
        /// </summary>
        public SlideLayoutType? Layout { get; set; }
        /// <summary>
        /// DesignName
        /// </summary>
        public String DesignName { get; set; }
        /// <summary>
        /// SlideMasterName
        /// </summary>
        public String SlideMasterName { get; set; }
        /// <summary>
        /// CustomLayoutName
        /// </summary>
        public String CustomLayoutName { get; set; }
        /// <summary>
        /// Shapes
        /// </summary>
        public IList<Shape> Shapes { get; set; }
        /// <summary>
        /// HeadersFooters
        /// </summary>
        public HeadersFooters HeadersFooters { get; set; }
        /// <summary>
        /// Hidden
        /// </summary>
        public Boolean? Hidden { get; set; }
        /// <summary>
        /// DisplayMasterShapes
        /// </summary>
        public Boolean? DisplayMasterShapes { get; set; }
        /// <summary>
        /// FollowMasterBackground
        /// </summary>
        public Boolean? FollowMasterBackground { get; set; }
        /// <summary>
        /// Background
        /// </summary>
        public FillFormat Background { get; set; }
        /// <summary>
        /// NotesPage
        /// </summary>
        public NotesPage NotesPage { get; set; }
    }
}
