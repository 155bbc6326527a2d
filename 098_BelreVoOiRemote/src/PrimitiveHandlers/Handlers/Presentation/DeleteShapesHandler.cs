/*
 * Implements presentation.deleteShapes as a best-effort batch. Each shape reference is deleted in
 * turn through the shape operations service, and per-shape failures are collected as errors tagged
 * with the reference and its array index, so the loop does not stop. A missing active presentation
 * aborts the remaining deletions and is recorded as one untagged error. The result carries the
 * error list when any error occurred, and otherwise a null payload.
 */
using System;
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    /// <summary>
    /// Primitive handler to delete shapes.
    /// </summary>
    public partial class DeleteShapesHandler : IPrimitiveHandler
    {
        private readonly IPowerPointShapeOperations _shapeOperations;

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "presentation.deleteShapes";

        /// <summary>
        /// Initializes a new instance of the <see cref="DeleteShapesHandler"/> class.
        /// </summary>
        /// <param name="shapeOperations">The shape operations service.</param>
        public DeleteShapesHandler(IPowerPointShapeOperations shapeOperations)
        {
            _shapeOperations = shapeOperations ?? throw new ArgumentNullException(nameof(shapeOperations));
        }

        /// <summary>
        /// Invokes the primitive.
        /// </summary>
        /// <param name="shapeRefs">The shape references to delete.</param>
        /// <returns>The primitives result.</returns>
        public PrimitivesResult<object, ShapeRefWithIndex> Invoke(ShapeRef[] shapeRefs)
        {
            var errors = new List<PrimitivesResultError<ShapeRefWithIndex>>();

            // A null or empty array returns a single InvalidArgument error without calling the
            // shape service.
            if (shapeRefs == null || shapeRefs.Length == 0)
            {
                return PrimitivesResultHelper
                    .CreateSingleErrorResult<object, ShapeRefWithIndex>("InvalidArgument",
                        "shapeRefs cannot be null or empty");
            }

            try
            {
                for (int i = 0; i < shapeRefs.Length; i++)
                {
                    var shapeRef = shapeRefs[i];
                    try
                    {
                        _shapeOperations.DeleteShape(shapeRef);
                    }
                    catch (PowerPointNoActivePresentationException)
                    {
                        // This exception is rethrown so it escapes the inner catch-all and reaches
                        // the outer handler, which ends the whole loop instead of recording the
                        // exception once per shape.
                        throw;
                    }
                    catch (Exception e)
                    {
                        // For example, with three refs where index 1 fails, the loop still deletes
                        // index 2, and the result holds one error tagged with index 1.
                        errors.Add(PrimitivesResultHelper
                            .ToPrimitivesResultError<ShapeRefWithIndex>(e,
                                new ShapeRefWithIndex(shapeRef, i)));
                    }
                }
            }
            catch (PowerPointNoActivePresentationException e)
            {
                // Shapes deleted before this exception stay deleted, and the error carries no
                // shape reference.
                errors.Add(PrimitivesResultHelper.ToPrimitivesResultError<ShapeRefWithIndex>(e));
            }

            if (errors.Count > 0)
            {
                return new PrimitivesResult<object, ShapeRefWithIndex>(errors);
            }

            return new PrimitivesResult<object, ShapeRefWithIndex>(null);
        }
    }
}
