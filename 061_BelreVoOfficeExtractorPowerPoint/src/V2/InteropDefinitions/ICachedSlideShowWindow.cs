/*
 * Exposes a SlideShowWindow through Element: activity, full-screen flag and float position and
 * size as TryGet and nullable pairs. The view is handed out raw by TryGetView and as a wrapper by
 * View.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedSlideShowWindow {
    SlideShowWindow Element { get; }
    bool TryGetActive(out bool? value);
    bool? Active { get; }
    bool TryGetIsFullScreen(out bool? value);
    bool? IsFullScreen { get; }
    bool TryGetWidth(out float? value);
    float? Width { get; }
    bool TryGetHeight(out float? value);
    float? Height { get; }
    bool TryGetTop(out float? value);
    float? Top { get; }
    bool TryGetLeft(out float? value);
    float? Left { get; }
    bool TryGetView(out SlideShowView value);
    ICachedSlideShowView View { get; }
}
