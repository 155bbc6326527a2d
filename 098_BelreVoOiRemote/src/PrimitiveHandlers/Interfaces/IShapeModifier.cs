using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Interface for an object that can modify a PowerPoint Shape.
    /// </summary>
    public interface IShapeModifier
    {
        /// <summary>
        /// Method to modify a shape based on a modifyShape object.
        /// </summary>
        /// <param name="shape">The shape to modify.</param>
        /// <param name="modification">The modification to apply.</param>
        /// <returns>Returns a list of primitives errors which indicate which modifications, if any, were unsuccessful.</returns>
        IList<PrimitivesResultError<ModifyShape>> ApplyModifications(Shape shape, ModifyShape modification);
    }
}
