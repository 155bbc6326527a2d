/*
 * One method that takes a PowerPoint Shape and returns nothing.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IFormatter
    {
        void Apply(Shape shape);
    }
}
