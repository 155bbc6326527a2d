/*
 * Applies a batch of shape modifications and gathers every problem into one result instead of
 * throwing. Each entry's shape is looked up through the shape operations and passed with the entry
 * to the shape modifier, and the modifier's errors are collected. A failure in one entry is
 * recorded against that entry and processing continues. A missing active presentation aborts the
 * loop and is reported with no entry attached. The result carries null data on full success and
 * the error list otherwise.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class ModifyShapesHandler : IPrimitiveHandler
    {
        private readonly IPowerPointShapeOperations _shapeOperations;

        private readonly IShapeModifier _shapeModifier;

        /// <inheritdoc />
        public string Name => "presentation.modifyShapes";

        public ModifyShapesHandler(IPowerPointShapeOperations shapeOperations, IShapeModifier shapeModifier)
        {
            _shapeOperations = shapeOperations ?? throw new ArgumentNullException(nameof(shapeOperations));
            _shapeModifier = shapeModifier ?? throw new ArgumentNullException(nameof(shapeModifier));
        }

        public PrimitivesResult<object, ModifyShape> Invoke(ModifyShape[] shapeModifications)
        {
            var errors = new List<PrimitivesResultError<ModifyShape>>();

            // A null or empty array fails at once with a single InvalidArgument error, before any
            // shape is touched.
            if (shapeModifications == null || shapeModifications.Length == 0)
            {
                return PrimitivesResultHelper.CreateSingleErrorResult<object, ModifyShape>("InvalidArgument", "shapeModifications cannot be null or empty");
            }

            try
            {
                foreach (var shapeMod in shapeModifications)
                {
                    // A null element in the array throws here. The outer catch records it with no
                    // entry attached, and the batch ends.
                    if (shapeMod.ShapeRef == null)
                    {
                        errors.Add(new PrimitivesResultError<ModifyShape>("InvalidArgument", "shapeRef is required", shapeMod));
                        continue; // This shapeMod is bad, but the next might be okay. Keep processing.
                    }

                    // Catch order matters. The no-presentation exception must come before the
                    // general catch, or it would be recorded against one entry and the loop would
                    // go on.
                    try
                    {
                        var shape = _shapeOperations.GetShape(shapeMod.ShapeRef);

                        var shapeModErrors = _shapeModifier.ApplyModifications(shape, shapeMod);
                        errors.AddRange(shapeModErrors);
                    }
                    catch (PowerPointNoActivePresentationException)
                    {
                        throw; // This breaks the foreach and sends the error up higher
                    }
                    catch (Exception e)
                    {
                        errors.Add(PrimitivesResultHelper.ToPrimitivesResultError(e, shapeMod));
                    }


                }
            }
            catch (PowerPointNoActivePresentationException e)
            {
                errors.Add(PrimitivesResultHelper.ToPrimitivesResultError<ModifyShape>(e, null));
            }
            catch (Exception e)
            {
                errors.Add(PrimitivesResultHelper.ToPrimitivesResultError<ModifyShape>(e, null));
            }

            // Example: with three entries, one lacking a shapeRef and one failing its lookup,
            // there are two errors. The result is then built from the error list alone, with no
            // data.
            if (errors.Count == 0)
            {
                return new PrimitivesResult<object, ModifyShape>((object)null);
            }

            return new PrimitivesResult<object, ModifyShape>(errors);
        }
    }
}
