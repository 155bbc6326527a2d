/*
 * Resolves a presentation from an optional reference or the active one, picks a slide either by
 * the given ID or as the application's active slide, exports that slide to bytes and returns them
 * as a Base64 string. A missing active slide is reported by throwing a PrimitivesException with
 * code "MissingActiveSlide", not through a result object.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
    /// <summary>
    /// Service for exporting a slide from a presentation as base64 data.
    /// </summary>
    public partial class ExportSlideAsBase64PrimitivesService : IExportSlideAsBase64PrimitivesService
    {
        private readonly IPowerPointApplicationWrapper _applicationWrapper;
        private readonly IPowerPointExporter _powerPointExporter;
        private readonly IPowerPointSlideSelector _slideSelector;

        private readonly IPresentationByRefLocator _presentationByRefLocator;

        public ExportSlideAsBase64PrimitivesService(
            IPresentationByRefLocator presentationByRefLocator,
            IPowerPointSlideSelector slideSelector,
            IPowerPointExporter powerPointExporter,
            IPowerPointApplicationWrapper applicationWrapper)
        {
            _presentationByRefLocator = presentationByRefLocator ?? throw new ArgumentNullException(nameof(presentationByRefLocator));
            _slideSelector = slideSelector ?? throw new ArgumentNullException(nameof(slideSelector));
            _powerPointExporter = powerPointExporter ?? throw new ArgumentNullException(nameof(powerPointExporter));
            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
        }

        public string ExportSlideAsBase64(ExportSlideAsBase64PrimitiveOptions options = null)
        {
            // The resolved presentation is only used when a SlideId is given; without one the
            // slide comes from the application wrapper's active slide instead.
            var presentation = _presentationByRefLocator.FindByRefOrActive(options?.PresentationRef);
            // A null options object and a null SlideId both take the active-slide branch, and the
            // ?? throws only when the wrapper has no active slide.
            var slide = options?.SlideId == null
                ? _applicationWrapper.ActiveSlide ?? throw new PrimitivesException("MissingActiveSlide", "No active slide is available.")
                : _slideSelector.FindSlideById(presentation, options.SlideId);

            var slideBytes = _powerPointExporter.ExportSlideAsBytes(slide);

            // Base64 turns every 3 bytes into 4 characters, so a 3,000-byte export becomes a
            // 4,000-character string.
            return Convert.ToBase64String(slideBytes);
        }
    }
}
