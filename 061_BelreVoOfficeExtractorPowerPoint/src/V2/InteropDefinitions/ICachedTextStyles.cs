using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
/// <summary>
/// Exposes a TextStyles collection through Element. It gives the title, body and default text
/// styles, each as a raw TextStyle through TryGet or as a wrapper through a property.
/// </summary>
public interface ICachedTextStyles {
    TextStyles Element { get; }
    bool TryGetTitle(out TextStyle value);
    ICachedTextStyle Title { get; }
    bool TryGetBody(out TextStyle value);
    ICachedTextStyle Body { get; }
    bool TryGetDefault(out TextStyle value);
    ICachedTextStyle Default { get; }
}
