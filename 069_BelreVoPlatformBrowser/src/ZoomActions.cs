/*
 * Commands to zoom in, zoom out, or reset the zoom.
 */
namespace BelreVo.Platform.Browser
{
    public interface ZoomActions
    {
        void ZoomIn();
        void ZoomOut();
        void ZoomReset();
    }
}
