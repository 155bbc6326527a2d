/*
 * Wraps a TagEntry from the project's helpers rather than an interop object. It gives the tag's
 * name and value as strings, each by TryGet or by property.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTag {
    TagEntry Element { get; }
    bool TryGetName(out string value);
    string Name { get; }
    bool TryGetValue(out string value);
    string Value { get; }
}
