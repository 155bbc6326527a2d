using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for PowerPoint Open Presentation From Base64
    /// </summary>
    public class OpenPresentationFromBase64Handler : IPrimitiveHandler
    {
        private readonly IOpenPresentationFromBase64Service _service;

        /// <summary>
        /// Constructor
        /// </summary>
        public OpenPresentationFromBase64Handler(IOpenPresentationFromBase64Service service)
        {
            _service = service ?? throw new ArgumentNullException(nameof(service));
        }

        /// <inheritdoc />
        public string Name => "presentation.experimental.openPresentationFromBase64";

        /// <summary>
        /// A Method to handle the opening PowerPoint Presentation From Base64
        /// <param name="pptxPresentationBase64">The presentation content as base64.</param>
        /// </summary>
        public OpenPresentationFromBase64Result Invoke(string pptxPresentationBase64)
        {
            if (pptxPresentationBase64 == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(pptxPresentationBase64));
            }

            return _service.OpenPresentationFromBase64(pptxPresentationBase64);
        }
    }
}
