/*
 * A view: type, zoom, and the active slide, kept both as an id and as a Slide object.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class View
    {
        public ViewType? Type { get; set; }
        public int? ActiveSlideId { get; set; }
        public int? Zoom { get; set; }
        public Slide ActiveSlide { get; set; }
    }
}
