/*
 * Declares shape deletion, lookup and selection along with IShapeTagger's tag members; a single
 * shape is named by a ShapeRef, a selection by slide id and shape ids.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface IPowerPointShapeOperations : IShapeTagger
    {
        void DeleteShape(DMInterfaces.Pitchbook.Models.PrimitivesApi.ShapeRef shapeRef);
        Shape GetShape(DMInterfaces.Pitchbook.Models.PrimitivesApi.ShapeRef shapeRef);
        void SelectShapes(string slideId, IEnumerable<string> shapeIds);
    }
}
