/*
 * Mirrors the plain base64 slide-insert primitive under the name
 * presentation.experimental.insertSlidesFromBase64WithSourceFormatting, differing only in calling
 * the shim's source-formatting insert method. Null content is rejected, an optional destination
 * path is derived from the presentation reference, and the shim's inserted-slide list is returned.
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
    public class InsertSlidesFromBase64WithSourceFormattingHandler : IPrimitiveHandler
    {
        private readonly IDMInsertPowerPointSlidesShim _dmShim;
        private readonly IPresentationByRefLocator _locator;

        public string Name => "presentation.experimental.insertSlidesFromBase64WithSourceFormatting";

        public InsertSlidesFromBase64WithSourceFormattingHandler(
            IDMInsertPowerPointSlidesShim dmShim,
            IPresentationByRefLocator locator)
        {
            _dmShim = dmShim ?? throw new ArgumentNullException(nameof(dmShim));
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

            string destPresentationPath = null;
            if (options?.PresentationRef != null)
            {
                // The reference's own FullName takes precedence, and the locator runs only when
                // that is null. With no reference at all, the path passed on stays null.
                destPresentationPath = options.PresentationRef.FullName ??
                                       _locator.FindByRefOrActive(options.PresentationRef).FullName;
            }

            return await _dmShim.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(pptxPresentationBase64, options,
                    destPresentationPath);
        }
    }
}
