/*
 * Exposes a named primitive that passes its optional export options straight to an injected export
 * service and returns that service's string unchanged. The handler adds no validation of its own,
 * so null options reach the service as they are.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public class ExportSlideAsBase64Handler : IPrimitiveHandler
    {
        private readonly IExportSlideAsBase64PrimitivesService _exportSlideAsBase64PrimitivesService;

        public ExportSlideAsBase64Handler(IExportSlideAsBase64PrimitivesService exportSlideAsBase64PrimitivesService)
        {
            // The service is required at construction, so Invoke never runs with a null
            // dependency.
            _exportSlideAsBase64PrimitivesService = exportSlideAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(exportSlideAsBase64PrimitivesService));
        }

        public string Name => "presentation.experimental.exportSlideAsBase64";

        /// <summary>
        /// Executes presentation.experimental.exportSlideAsBase64 on active presentation.
        /// </summary>
        /// <param name="options">The export options.</param>
        /// <returns>Slide context in Base64 format.</returns>
        public string Invoke(ExportSlideAsBase64PrimitiveOptions options = null)
        {
            // Options default to null when the caller omits them, and the service decides how null
            // is handled.
            return _exportSlideAsBase64PrimitivesService.ExportSlideAsBase64(options);
        }
    }
}
