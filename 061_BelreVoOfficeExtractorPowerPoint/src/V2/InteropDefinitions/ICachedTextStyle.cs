using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
/// <summary>
/// Exposes a TextStyle through Element, with a nullable level count and a way to fetch each level's
/// wrapper by index.
/// </summary>
public interface ICachedTextStyle {
    TextStyle Element { get; }
    bool TryGetLevelsCount(out int? value);
    int? LevelsCount { get; }
    bool TryGetLevels(int index, out ICachedTextStyleLevel value);
}
