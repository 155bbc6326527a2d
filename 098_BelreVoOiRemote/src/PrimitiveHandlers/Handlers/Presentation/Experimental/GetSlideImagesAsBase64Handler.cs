using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for PowerPoint Retrieving SlideImages As Base64
    /// </summary>
    public class GetSlideImagesAsBase64Handler : IPrimitiveHandler
    {

        private readonly IGetSlideImagesAsBase64PrimitivesService _getSlideImagesAsBase64PrimitivesService;

        /// <summary>
        /// Constructor
        /// </summary>
        public GetSlideImagesAsBase64Handler(IGetSlideImagesAsBase64PrimitivesService getSlideImagesAsBase64PrimitivesService)
        {
            _getSlideImagesAsBase64PrimitivesService = getSlideImagesAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(getSlideImagesAsBase64PrimitivesService));
        }

        /// <inheritdoc />
        public string Name => "presentation.experimental.getSlideImagesAsBase64";

        /// <summary>
        /// A Method to handle the Retrieving of PowerPoint Slide Images As Base64
        /// <param name="options">The options used for generating the base64</param>
        /// </summary>
        public PrimitivesResult<IReadOnlyList<GetSlideImageAsBase64Result>, SlideIdWithIndex> Invoke(GetSlideImagesAsBase64PrimitiveOptions options = null)
        {
            // Failures for individual slides are reported keyed by slide id and index instead of
            // being thrown.
            return _getSlideImagesAsBase64PrimitivesService.GetSlideImagesAsBase64(options);
        }
    }
}
