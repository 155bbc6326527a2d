/*
 * Callback taking a PowerPoint Shape and a Slide, returning nothing.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public delegate void DuplicateShapeDelegate(Shape shape, Slide slide);
}
