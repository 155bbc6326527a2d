/*
 * Selects a set of slides by id and reports failures id by id. Each id is validated on its own.
 * Valid ids are collected and then selected together in one call, while invalid ones become errors
 * that carry the id and its position in the input array. A missing active presentation stops the
 * loop and is reported as one error with no context. The result carries null data when there were
 * no errors; otherwise it carries the error list, even if some slides were selected.
 */
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public partial class SetSelectedSlidesHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        public string Name => "presentation.experimental.setSelectedSlides";

        public SetSelectedSlidesHandler(IPowerPointPresentationOperations presentationOperations)
        {
            _presentationOperations = presentationOperations ?? throw new ArgumentNullException(nameof(presentationOperations));
        }

        public PrimitivesResult<object, SlideIdWithIndex> Invoke(string[] slideIds)
        {
            var successfulIds = new List<string>();
            var errors = new List<PrimitivesResultError<SlideIdWithIndex>>();

            // A null or empty array returns an InvalidArgument error before PowerPoint is touched.
            if (slideIds == null || slideIds.Length == 0)
            {
                return PrimitivesResultHelper.CreateSingleErrorResult<object, SlideIdWithIndex>("InvalidArgument", "slideIds cannot be null or empty");
            }

            try
            {
                for (var i = 0; i < slideIds.Length; i++)
                {
                    var slideId = slideIds[i];
                    try
                    {
                        _presentationOperations.ValidateSlideExists(slideId);
                        successfulIds.Add(slideId);
                    }
                    catch (PowerPointNoActivePresentationException)
                    {
                        // The exception is rethrown so the outer catch ends processing of all
                        // remaining ids and records a single error instead of one per id.
                        throw;
                    }
                    catch (Exception ex)
                    {
                        // For ids [a, b, c] where b fails validation, errors holds (b, 1), and a
                        // and c are still selected.
                        errors.Add(ex.ToPrimitivesResultError(new SlideIdWithIndex(slideId, i)));
                    }
                }

                if (successfulIds.Count > 0)
                {
                    // SelectSlides is skipped when no id passed validation, so the current
                    // selection is left as it is.
                    _presentationOperations.SelectSlides(successfulIds.ToArray());
                }
            }
            catch (PowerPointNoActivePresentationException ex)
            {
                // Errors already gathered for earlier ids are kept alongside this one.
                errors.Add(ex.ToPrimitivesResultError<SlideIdWithIndex>(context: null));
            }

            return errors.Count == 0
                ? new PrimitivesResult<object, SlideIdWithIndex>(data: null)
                : new PrimitivesResult<object, SlideIdWithIndex>(errors: errors);
        }
    }
}
