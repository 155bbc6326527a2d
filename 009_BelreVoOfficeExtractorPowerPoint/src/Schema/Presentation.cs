namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Presentation
    /// </summary>
    public partial class Presentation {

        /// <summary>
        /// Source
        /// </summary>
        public PresentationSource Source { get; set; }
        /// <summary>
        /// Slides
        /// </summary>
        public IList<Slide> Slides { get; set; }
        /// <summary>
        /// Designs
        /// </summary>
        public IList<Design> Designs { get; set; }
        /// <summary>
        /// ExtraColors
        /// </summary>
        public IList<ExtraColor> ExtraColors { get; set; }
        /// <summary>
        /// Tags
        /// </summary>
        public IDictionary<String, String> Tags { get; set; }
        /// <summary>
        /// NotesMaster
        /// </summary>
        public Master NotesMaster { get; set; }
        /// <summary>
        /// BuiltInDocumentProperties
        /// </summary>
        public IList<DocumentProperty> BuiltInDocumentProperties { get; set; }
        /// <summary>
        /// CustomDocumentProperties
        /// </summary>
        public IList<DocumentProperty> CustomDocumentProperties { get; set; }
        /// <summary>
        /// PageSetup
        /// </summary>
        public PageSetup PageSetup { get; set; }
        /// <summary>
        /// Runtime
        /// </summary>
        public PresentationRuntime Runtime { get; set; }
        /// <summary>
        /// Sections
        /// </summary>
        public IList<Section> Sections { get; set; }
        /// <summary>
        /// SlideShowSettings
        /// </summary>
        public SlideShowSettings SlideShowSettings { get; set; }
    }
}
