using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
    /// <summary>
    /// Service for exporting a presentation as base64 data.
    /// </summary>
    public partial class ExportPresentationAsBase64PrimitivesService : IExportPresentationAsBase64PrimitivesService
    {
        private readonly IPowerPointApplicationWrapper _applicationWrapper;
        private readonly IPowerPointExporter _slideExporter;
        private readonly IPowerPointSlideSelector _slideSelector;

        private readonly IPresentationByRefLocator _presentationByRefLocator;

        public ExportPresentationAsBase64PrimitivesService(
            IPowerPointApplicationWrapper applicationWrapper,
            IPresentationByRefLocator presentationByRefLocator,
            IPowerPointSlideSelector slideSelector,
            IPowerPointExporter slideExporter)
        {
            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
            _presentationByRefLocator = presentationByRefLocator ?? throw new ArgumentNullException(nameof(presentationByRefLocator));
            _slideExporter = slideExporter ?? throw new ArgumentNullException(nameof(slideExporter));
            _slideSelector = slideSelector ?? throw new ArgumentNullException(nameof(slideSelector));
        }

        /// <summary>
        /// Exports presentation as base64.
        /// When <see cref="ExportPresentationAsBase64PrimitiveOptions.SlideIds"/> is not provided
        /// the entire presentation is exported in one call and returned as a single result.
        /// When slide IDs are supplied the found slides are exported together in one call, and the result
        /// carries a <see cref="PrimitivesResultError{TContext}"/> for every ID that was not found in the presentation.
        /// </summary>
        public PrimitivesResult<string, SlideIdWithIndex> ExportPresentationAsBase64(ExportPresentationAsBase64PrimitiveOptions options = null)
        {
            var slideIds = options?.SlideIds;

            // Guard: an explicit but empty list is a caller mistake — reject it early with a clear message
            // rather than silently exporting the whole presentation as if no slides were specified.
            if (slideIds is { Count: 0 })
            {
                return SingleErrorResult("InvalidArgument", "Given slide IDs is empty.");
            }

            // Checked before lookup only when no reference is given, so a missing active
            // presentation becomes an error result rather than a failure inside the locator.
            if (options?.PresentationRef == null && !_applicationWrapper.HasActivePresentation)
            {
                return SingleErrorResult("MissingActivePresentation", "No active presentation.");
            }

            var presentation = _presentationByRefLocator.FindByRefOrActive(options?.PresentationRef);

            // No slide IDs supplied — export the entire presentation in a single call.
            if (slideIds == null)
            {
                var entireBytes = _slideExporter.ExportPresentationAsBytes(presentation);

                return new PrimitivesResult<string, SlideIdWithIndex>(Convert.ToBase64String(entireBytes));
            }

            // Slide IDs supplied — look up all slides in one pass and export them in a single call.
            var slideRangeResult = _slideSelector.FindSlideRangeByIds(presentation, slideIds);
            // Null when every ID was found, so the success result below then carries no errors.
            var lookupErrors = SlidesNotFoundToErrors(slideRangeResult.SlidesNotFound)?.ToList();

            // A null range means none of the IDs matched; only the not-found errors are returned,
            // with no data.
            if (slideRangeResult.SlideRange == null)
            {
                return new PrimitivesResult<string, SlideIdWithIndex>(lookupErrors);
            }

            // Found slides go out as one export even when some IDs were missing; those IDs travel
            // as errors beside the data.
            var combinedBytes = _slideExporter.ExportSlidesAsBytes(slideRangeResult.SlideRange);
            return new PrimitivesResult<string, SlideIdWithIndex>(
                Convert.ToBase64String(combinedBytes),
                lookupErrors);
        }

        /// <summary>
        /// Builds a <see cref="PrimitivesResult{TData,TErrorContext}"/> containing exactly one error and no
        /// successful export. Used for early-exit validation failures (empty slide list, no open presentation)
        /// so callers always receive a well-typed result object.
        /// </summary>
        private static PrimitivesResult<string, SlideIdWithIndex> SingleErrorResult(string code, string message) =>
            new([new PrimitivesResultError<SlideIdWithIndex>(code, message, null)]);

        /// <summary>
        /// Each tuple is (index, slide ID); the index is kept in the error context so the caller
        /// can match the error to its request entry.
        /// </summary>
        private static IEnumerable<PrimitivesResultError<SlideIdWithIndex>> SlidesNotFoundToErrors(
            IReadOnlyCollection<(int, string)> slidesNotFound)
        {
            if (slidesNotFound == null || slidesNotFound.Count == 0)
            {
                return null;
            }

            return slidesNotFound.Select(slideNotFound => new PrimitivesResultError<SlideIdWithIndex>(
                "InvalidArgument",
                $"Given slide ID {slideNotFound.Item2} not found.",
                new SlideIdWithIndex(slideNotFound.Item2, slideNotFound.Item1)));
        }
    }
}
