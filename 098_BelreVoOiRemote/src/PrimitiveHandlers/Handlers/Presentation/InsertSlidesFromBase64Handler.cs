/*
 * Implements presentation.experimental.insertSlidesFromBase64 asynchronously. It rejects null
 * base64 content and derives an optional destination file path from the presentation reference. It
 * then passes the content, the original options and that path to the slides shim, and returns the
 * shim's inserted-slide list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class InsertSlidesFromBase64Handler : IPrimitiveHandler
    {
        private readonly IDMInsertPowerPointSlidesShim _dmShim;
        private readonly IPresentationByRefLocator _locator;

        public string Name => "presentation.experimental.insertSlidesFromBase64";

        public InsertSlidesFromBase64Handler(
            IDMInsertPowerPointSlidesShim dmCoiCom,
            IPresentationByRefLocator locator)
        {
            _dmShim = dmCoiCom ?? throw new ArgumentNullException(nameof(dmCoiCom));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }
        
        public async Task<IEnumerable<InsertedSlideInfo>> InvokeAsync(string pptxPresentationBase64,
            InsertSlidesFromBase64PrimitiveOptions options = null)
        {
            // Only null is rejected; empty content goes on to the shim.
            if (pptxPresentationBase64 == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(pptxPresentationBase64));
            }

            // The path stays null when no reference is given, and the shim then receives null.
            string destPresentationPath = null;
            if (options?.PresentationRef != null)
            {
                // A FullName already on the reference is used as is. Only when it is null does the
                // locator resolve the reference, and the resolved presentation's FullName is used
                // instead.
                destPresentationPath = options.PresentationRef.FullName ??
                                       _locator.FindByRefOrActive(options.PresentationRef).FullName;
            }

            return await _dmShim.InsertPowerPointSlidesFromBase64Async(pptxPresentationBase64, options,
                destPresentationPath);
        }
    }
}
