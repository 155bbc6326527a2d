/*
 * Exposes a TableBackground through Element, with fill, picture, reflection and shadow each
 * available raw through TryGet or wrapped through a property.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTableBackground {
    TableBackground Element { get; }
    bool TryGetFill(out FillFormat value);
    ICachedFillFormat Fill { get; }
    bool TryGetPicture(out PictureFormat value);
    ICachedPictureFormat Picture { get; }
    /// <summary>
    /// The reflection type is written in full because this file imports only the PowerPoint interop
    /// namespace.
    /// </summary>
    bool TryGetReflection(out Microsoft.Office.Core.ReflectionFormat value);
    ICachedReflectionFormat Reflection { get; }
    bool TryGetShadow(out ShadowFormat value);
    ICachedShadowFormat Shadow { get; }
}
