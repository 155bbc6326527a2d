/*
 * Exposes a TableStyle through Element, giving its id and name as strings, each by TryGet or by
 * property.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTableStyle {
    TableStyle Element { get; }
    bool TryGetId(out string value);
    string Id { get; }
    bool TryGetName(out string value);
    string Name { get; }
}
