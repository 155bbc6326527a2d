/*
 * Callback taking a top and a bottom PowerPoint Shape, returning nothing.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public delegate void AlignShapeOverShapeDelegate(Shape topShape, Shape bottomShape);
}
