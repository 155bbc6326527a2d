/*
 * Inspects a PowerPoint Shape: its title shape id, whether it is a content shape, whether it
 * refers to a given id, its width through a bool Try method, and named extra data.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.SmartComponent
{
    public interface ISmartComponentData
    {
        string TitleShapeId(Shape shape);

        bool IsSmartComponentContentShape(Shape shape);

        bool RefersToTitle(Shape shape, string shapeId);
        bool TryGetWidth(Shape shape, out float width);
        bool IsSmartComponentWithAdditionalData(Shape shape, string dataName);
    }
}
