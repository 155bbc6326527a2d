/*
 * Renders PowerPoint slides to images and returns each as base64 inside a PrimitivesResult. With
 * explicit slide IDs, slides come from a referenced or active presentation and missing IDs become
 * per-slide errors alongside the images found. Without IDs, only the current active slide is
 * rendered. Validation failures return a single-error result instead of throwing. Lookup failures
 * from the locator or selector can still throw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
	/// <summary>
	/// Service for getting slide images as base64-encoded strings.
	/// </summary>
	public partial class GetSlideImagesAsBase64PrimitivesService : IGetSlideImagesAsBase64PrimitivesService
	{
		private readonly IPowerPointApplicationWrapper _applicationWrapper;
		private readonly IPowerPointExporter _slideExporter;
		private readonly IPowerPointSlideSelector _slideSelector;

		private readonly IPresentationByRefLocator _presentationByRefLocator;

		public GetSlideImagesAsBase64PrimitivesService(
			IPowerPointApplicationWrapper applicationWrapper,
			IPresentationByRefLocator presentationByRefLocator,
			IPowerPointSlideSelector slideSelector,
			IPowerPointExporter slideExporter)
		{
			_applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
			_presentationByRefLocator = presentationByRefLocator ?? throw new ArgumentNullException(nameof(presentationByRefLocator));
			_slideSelector = slideSelector ?? throw new ArgumentNullException(nameof(slideSelector));
			_slideExporter = slideExporter ?? throw new ArgumentNullException(nameof(slideExporter));
		}

		/// <inheritdoc />
		public PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex> GetSlideImagesAsBase64(
			GetSlideImagesAsBase64PrimitiveOptions options = null)
		{
			var requestedSlideIds = options?.SlideIds;
			var width = options?.Width;
			var height = options?.Height;

			// An empty list is rejected, while a null list means "use the active slide"; the two
			// cases behave differently.
			if (requestedSlideIds != null && requestedSlideIds.Count == 0)
			{
				return SingleErrorResult("InvalidArgument", "Given slide IDs is empty.");
			}

			// Zero passes this check; the exporter receives zero both for an explicit 0 and for an
			// omitted dimension.
			if ((width != null && width < 0) || (height != null && height < 0))
			{
				return SingleErrorResult("InvalidArgument", "Width and height must be non-negative.");
			}

			// This fails fast only when the call would fall back to the active presentation; with
			// a PresentationRef, the locator decides instead and throws if nothing matches.
			if (requestedSlideIds != null && options?.PresentationRef == null && !_applicationWrapper.HasActivePresentation)
			{
				return SingleErrorResult("MissingActivePresentation", "No active presentation.");
			}

			// In active-slide mode the PresentationRef is ignored, and the active presentation and
			// slide are used.
			if (requestedSlideIds == null && !_applicationWrapper.HasActiveSlide)
			{
				return SingleErrorResult("MissingActiveSlide", "No active slide.");
			}

			var presentation = _presentationByRefLocator.FindByRefOrActive(
				requestedSlideIds != null ? options?.PresentationRef : null);
			// The active-slide branch builds a lookup result with a one-slide range and an empty
			// not-found list, so both branches flow through the same code below.
			var slideSelection = requestedSlideIds != null
				? _slideSelector.FindSlideRangeByIds(presentation, requestedSlideIds)
				: new Utilities.Office.PowerPoint.Models.SlideRangeLookupResult(
					presentation.Slides.Range(_applicationWrapper.ActiveSlide.SlideIndex),
					Array.Empty<(int SlideIndex, string SlideId)>());

			var slidesNotFoundResults = SlidesNotFoundToErrors(slideSelection.SlidesNotFound);

			// With no range there is nothing to export, and the result carries only the not-found
			// errors.
			if (slideSelection.SlideRange == null)
			{
				return new PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex>(
					slidesNotFoundResults);
			}

			var resultsOrError = ExportImages(slideSelection.SlideRange, width, height);

			// Images and not-found errors travel together, so a request for IDs "256" and "999"
			// where only "256" exists can yield one image plus one InvalidArgument error for
			// "999".
			return new PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex>(
				resultsOrError,
				slidesNotFoundResults);
		}

		/// <summary>
		/// Exports slides in range order, one exporter call per slide.
		/// </summary>
		private IReadOnlyList<GetSlideImageAsBase64Result> ExportImages(SlideRange slideRange, int? width, int? height)
		{
			var results = new List<GetSlideImageAsBase64Result>(slideRange.Count);

			foreach (Slide slide in slideRange)
			{
				var imageBytes = _slideExporter.ExportSlideImageAsBytes(slide, width ?? 0, height ?? 0);
				// The result echoes the requested dimensions, so an omitted width stays null here
				// even though 0 was passed to the exporter.
				results.Add(new GetSlideImageAsBase64Result
				{
					SlideId = slide.SlideID.ToString(),
					Width = width,
					Height = height,
					ImageBase64 = Convert.ToBase64String(imageBytes),
				});
			}

			return results;
		}

		private static PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex> SingleErrorResult(
			string code,
			string message)
			=> new PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex>(
				new PrimitivesResultError<SlideIdWithIndex>[]
				{
					new PrimitivesResultError<SlideIdWithIndex>(code, message, null),
				});

		/// <summary>
		/// Each missing ID becomes an InvalidArgument error whose payload keeps both the ID and its
		/// position in the request, so callers can tell which entry failed.
		/// </summary>
		private static IReadOnlyList<PrimitivesResultError<SlideIdWithIndex>> SlidesNotFoundToErrors(
			IReadOnlyCollection<(int SlideIndex, string SlideId)> slidesNotFound)
		{
			if (slidesNotFound == null || slidesNotFound.Count == 0)
			{
				return Array.Empty<PrimitivesResultError<SlideIdWithIndex>>();
			}

			return slidesNotFound
				.Select(slideNotFound => new PrimitivesResultError<SlideIdWithIndex>(
					"InvalidArgument",
					$"Given slide ID {slideNotFound.SlideId} not found.",
					new SlideIdWithIndex(slideNotFound.SlideId, slideNotFound.SlideIndex)))
				.ToList();
		}
	}
}
