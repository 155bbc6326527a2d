/*
 * A slide with its ids, layout, design, custom layout, shapes, headers and footers, background,
 * notes page and tags.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using System.Collections.Generic;

    public class Slide
    {
        /// <summary>
        /// SlideId, Index and SlideNumber are three separate values set independently; do not treat
        /// one as another.
        /// </summary>
        public int? SlideId { get; set; }
        public string Name { get; set; }
        public int? Index { get; set; }
        public int? SlideNumber { get; set; }
        public IList<Tag> Tags { get; set; }
        public wapp.Enums.SlideLayoutType? Layout { get; set; }
        public Design Design { get; set; }
        public CustomLayout CustomLayout { get; set; }
        public IList<Shape> Shapes { get; set; }
        public HeadersFooters HeadersFooters { get; set; }
        public bool? Hidden { get; set; }
        /// <summary>
        /// Master-related flags are copied as plain values, not applied.
        /// </summary>
        public bool? DisplayMasterShapes { get; set; }
        public bool? FollowMasterBackground { get; set; }
        public FillFormat Background { get; set; }
        public NotesPage NotesPage { get; set; }
    }
}
