/*
 * Takes a sequence of PowerPoint shapes and returns them as an array.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public delegate Shape[] SortShapesDelegate(IEnumerable<Shape> shapes);
}
