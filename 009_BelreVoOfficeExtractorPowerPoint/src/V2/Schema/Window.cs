/*
 * A window: active flag, caption, state, float position and size, and a nested View that may be
 * null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class Window
    {
        public bool? Active { get; set; }
        public string Caption { get; set; }
        public wapp.Enums.WindowState? WindowState { get; set; }
        public float? Width { get; set; }
        public float? Height { get; set; }
        public float? Top { get; set; }
        public float? Left { get; set; }
        public View View { get; set; }
    }
}
