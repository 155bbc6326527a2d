using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
/// <summary>
/// Exposes a DocumentWindow through Element. It gives activity, caption, window state and float
/// position and size as pairs of a bool-returning TryGet method and a nullable property. Its view
/// is handed out raw by TryGetView or as a wrapper by View.
/// </summary>
public interface ICachedWindow {
    DocumentWindow Element { get; }
    bool TryGetActive(out bool? value);
    bool? Active { get; }
    bool TryGetCaption(out string value);
    string Caption { get; }
    bool TryGetWindowState(out WindowState? value);
    WindowState? WindowState { get; }
    bool TryGetWidth(out float? value);
    float? Width { get; }
    bool TryGetHeight(out float? value);
    float? Height { get; }
    bool TryGetTop(out float? value);
    float? Top { get; }
    bool TryGetLeft(out float? value);
    float? Left { get; }
    bool TryGetView(out View value);
    ICachedView View { get; }
}
