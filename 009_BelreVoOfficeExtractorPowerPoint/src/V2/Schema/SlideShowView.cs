/*
 * A slide show view: its state, show position, active slide id, zoom, show name and whether media
 * controls are visible.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class SlideShowView
    {
        public wapp.Enums.SlideShowState? State { get; set; }
        public int? CurrentShowPosition { get; set; }
        public int? ActiveSlideId { get; set; }
        public int? Zoom { get; set; }
        public string SlideShowName { get; set; }
        public bool? MediaControlsVisible { get; set; }
    }
}
