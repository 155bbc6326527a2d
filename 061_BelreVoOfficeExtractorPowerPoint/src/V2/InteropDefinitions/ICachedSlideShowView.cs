/*
 * Exposes a running SlideShowView through Element. Its state, position, active slide id, zoom,
 * show name and media-control visibility each come as a bool-returning TryGet method paired with a
 * nullable property.
 */
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedSlideShowView {
    SlideShowView Element { get; }
    bool TryGetState(out SlideShowState? value);
    SlideShowState? State { get; }
    bool TryGetCurrentShowPosition(out int? value);
    int? CurrentShowPosition { get; }
    bool TryGetActiveSlideId(out int? value);
    int? ActiveSlideId { get; }
    bool TryGetZoom(out int? value);
    int? Zoom { get; }
    bool TryGetSlideShowName(out string value);
    string SlideShowName { get; }
    bool TryGetMediaControlsVisible(out bool? value);
    bool? MediaControlsVisible { get; }
}
