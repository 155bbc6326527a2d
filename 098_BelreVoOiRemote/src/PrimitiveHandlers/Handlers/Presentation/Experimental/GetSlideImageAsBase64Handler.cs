using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// Handler for "presentation.experimental.getSlideImageAsBase64" primitive command.
    /// </summary>
    public partial class GetSlideImageAsBase64Handler : IPrimitiveHandler
    {
        private readonly IPowerPointApplicationWrapper _applicationWrapper;
        private readonly IPowerPointExporter _exporter;
        private readonly IPowerPointSlideSelector _slideSelector;

        /// <summary>
        /// Initializes a new instance of the GetSlideImageAsBase64Handler class.
        /// </summary>
        /// <param name="exporter">PowerPoint exporter.</param>
        /// <param name="applicationWrapper">Application wrapper for ActivePresentation and ActiveSlide (Dispatcher thread only).</param>
        /// <param name="slideSelector">Slide selector for resolving slide by identifier; handler only calls when slideId is non-empty.</param>
        public GetSlideImageAsBase64Handler(
            IPowerPointExporter exporter,
            IPowerPointApplicationWrapper applicationWrapper,
            IPowerPointSlideSelector slideSelector)
        {
            _exporter = exporter ?? throw new ArgumentNullException(nameof(exporter));
            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
            _slideSelector = slideSelector ?? throw new ArgumentNullException(nameof(slideSelector));
        }

        /// <inheritdoc />
        public string Name => "presentation.experimental.getSlideImageAsBase64";

        /// <summary>
        /// Invokes the primitive: resolves slide (slideId or active slide), exports as PNG via the exporter, returns base64.
        /// </summary>
        /// <param name="parameters">Primitive parameters (flat per RPC spec).</param>
        /// <returns>Result with imageBase64, slideId, width, height.</returns>
        public GetSlideImageAsBase64Result Invoke(GetSlideImageAsBase64Params parameters = null)
        {
            var param = parameters ?? new GetSlideImageAsBase64Params();
            // Omitted dimensions count as 0, so only an explicit negative value is rejected. For
            // example, width null with height -1 fails, while both null passes.
            if ((param.Width ?? 0) < 0 || (param.Height ?? 0) < 0)
            {
                throw new InvalidArgumentPrimitiveException("Width and height must be non-negative values.");
            }

            Slide slide = ResolveSlide(param.SlideId);
            // Missing dimensions reach the exporter as 0; how 0 is sized is up to the exporter.
            var imageBytes = _exporter.ExportSlideImageAsBytes(slide, param.Width ?? 0, param.Height ?? 0);
            // Both null and zero-length output count as failure, so the result never carries an
            // empty image string.
            if (imageBytes == null || imageBytes.Length == 0)
            {
                throw new PrimitivesException("InternalError", "Export returned empty data. The slide could not be exported as PNG.");
            }

            var imageBase64 = Convert.ToBase64String(imageBytes);
            return new GetSlideImageAsBase64Result
            {
                ImageBase64 = imageBase64,
                SlideId = slide.SlideID.ToString(),
                Width = param.Width,
                Height = param.Height
            };
        }

        private Slide ResolveSlide(string slideId)
        {
            // The active presentation is checked first, so a missing presentation is reported even
            // when a slideId was given.
            Microsoft.Office.Interop.PowerPoint.Presentation presentation = _applicationWrapper.ActivePresentation
                ?? throw new PrimitivesException("MissingActivePresentation", "No active presentation is open.");

            // A whitespace-only id is treated like no id and falls back to the active slide.
            if (!string.IsNullOrWhiteSpace(slideId))
            {
                return _slideSelector.FindSlideById(presentation, slideId);
            }

            return _applicationWrapper.ActiveSlide
                ?? throw new PrimitivesException("MissingActiveSlide", "No active slide is available.");
        }
    }
}
