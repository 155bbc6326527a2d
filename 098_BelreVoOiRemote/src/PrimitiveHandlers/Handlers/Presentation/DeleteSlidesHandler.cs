/*
 * Implements presentation.deleteSlides. It resolves the target presentation once from the optional
 * reference, then deletes each slide ID in order. Per-slide failures are collected with the ID and
 * its index, so the remaining slides are still attempted. A failure to locate the presentation
 * becomes a single untagged error. The result carries the error list, or a null payload when
 * nothing failed.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class DeleteSlidesHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        private readonly IPresentationByRefLocator _locator;

        public string Name => "presentation.deleteSlides";

        public DeleteSlidesHandler(
            IPowerPointPresentationOperations presentationOperations,
            IPresentationByRefLocator locator
        )
        {
            _presentationOperations = presentationOperations ??
                                      throw new ArgumentNullException(nameof(presentationOperations));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public PrimitivesResult<object, SlideIdWithIndex> Invoke(string[] slideIds,
            DeleteSlidesOptions options = null)
        {
            List<PrimitivesResultError<SlideIdWithIndex>> errors = new List<PrimitivesResultError<SlideIdWithIndex>>();

            // This check runs before the locator, so an empty request never resolves a
            // presentation.
            if (slideIds == null || slideIds.Length == 0)
            {
                return PrimitivesResultHelper
                    .CreateSingleErrorResult<object, SlideIdWithIndex>("InvalidArgument",
                        "slideIds cannot be null or empty");
            }

            try
            {
                // The presentation is resolved outside the loop, so every slide is deleted from
                // the same presentation. If the locator throws either of the two exceptions caught
                // below, no slide is touched.
                var presentation = _locator.FindByRefOrActive(options?.PresentationRef);

                for (int i = 0; i < slideIds.Length; i++)
                {
                    var slideId = slideIds[i];
                    try
                    {
                        _presentationOperations.DeleteSlide(slideId, presentation);
                    }
                    catch (Exception e)
                    {
                        errors.Add(PrimitivesResultHelper
                            .ToPrimitivesResultError<SlideIdWithIndex>(e,
                                new SlideIdWithIndex(slideId, i)));
                    }
                }
            }
            catch (PowerPointNoActivePresentationException e)
            {
                errors.Add(PrimitivesResultHelper.ToPrimitivesResultError<SlideIdWithIndex>(e));
            }
            catch (PowerPointPresentationNotFoundException e)
            {
                errors.Add(PrimitivesResultHelper.ToPrimitivesResultError<SlideIdWithIndex>(e));
            }

            if (errors.Count > 0)
            {
                return new PrimitivesResult<object, SlideIdWithIndex>(errors);
            }

            return new PrimitivesResult<object, SlideIdWithIndex>(null);
        }
    }
}
