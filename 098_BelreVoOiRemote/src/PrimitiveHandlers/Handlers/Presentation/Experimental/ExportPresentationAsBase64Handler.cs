using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for PowerPoint Exporting To Base64
    /// </summary>
    public class ExportPresentationAsBase64Handler : IPrimitiveHandler
    {
        private readonly IExportPresentationAsBase64PrimitivesService _exportPresentationAsBase64PrimitivesService;

        /// <inheritdoc />
        public string Name => "presentation.experimental.exportPresentationAsBase64";

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="exportPresentationAsBase64PrimitivesService">to export presentation as Base64</param>
        public ExportPresentationAsBase64Handler(IExportPresentationAsBase64PrimitivesService exportPresentationAsBase64PrimitivesService)
        {
            _exportPresentationAsBase64PrimitivesService = exportPresentationAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(exportPresentationAsBase64PrimitivesService));
        }

        /// <summary>
        /// A Method to handle the Exporting PowerPoint Presentation TO Base64
        /// <param name="options">The options used for generating the base64</param>
        /// </summary>
        public PrimitivesResult<string, SlideIdWithIndex> Invoke(ExportPresentationAsBase64PrimitiveOptions options = null)
        {
            // Per-slide errors come back keyed by slide id and index inside the result rather than
            // being thrown.
            return _exportPresentationAsBase64PrimitivesService.ExportPresentationAsBase64(options);
        }
    }
}
