/*
 * Wraps a soft-edge format from the Office core library, giving its type and radius as TryGet and
 * nullable pairs.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Core;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedSoftEdgeFormat {
    SoftEdgeFormat Element { get; }
    bool TryGetType(out SoftEdgeType? value);
    SoftEdgeType? Type { get; }
    bool TryGetRadius(out float? value);
    float? Radius { get; }
}
