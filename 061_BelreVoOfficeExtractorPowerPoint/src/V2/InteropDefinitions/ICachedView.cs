using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
/// <summary>
/// Exposes a document View through Element. It gives the view type, active slide id and zoom as
/// TryGet and nullable pairs. The active slide comes raw through TryGetActiveSlide or wrapped
/// through ActiveSlide.
/// </summary>
public interface ICachedView {
    View Element { get; }
    bool TryGetType(out ViewType? value);
    ViewType? Type { get; }
    bool TryGetActiveSlideId(out int? value);
    int? ActiveSlideId { get; }
    bool TryGetZoom(out int? value);
    int? Zoom { get; }
    bool TryGetActiveSlide(out Slide value);
    ICachedSlide ActiveSlide { get; }
}
