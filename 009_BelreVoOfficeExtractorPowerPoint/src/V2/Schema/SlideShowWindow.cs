/*
 * A slide show window: active and full-screen flags, float position and size, and its nested
 * SlideShowView, which may be null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class SlideShowWindow
    {
        public bool? Active { get; set; }
        public bool? IsFullScreen { get; set; }
        public float? Width { get; set; }
        public float? Height { get; set; }
        public float? Top { get; set; }

        public float? Left { get; set; }
        public SlideShowView View { get; set; }
    }
}
