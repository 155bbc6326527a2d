/*
 * Inserts slides from a base64-encoded pptx into the pitchbook by forwarding to the DM shim
 * asynchronously. The only check is for a null payload. The result is null once the shim's task
 * completes.
 */
using System;
using System.Threading.Tasks;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class InsertPitchbookPowerPointSlidesFromBase64PrimitiveHandler : IPrimitiveHandler
    {
        private readonly IDMInsertPowerPointSlidesShim _dmShim;

        /// <inheritdoc />
        public string Name => "presentation.insertPitchbookPowerPointSlidesFromBase64";

        public InsertPitchbookPowerPointSlidesFromBase64PrimitiveHandler(IDMInsertPowerPointSlidesShim dmCoiCom)
        {
            _dmShim = dmCoiCom ?? throw new ArgumentNullException(nameof(dmCoiCom));
        }

        public async Task<object> InvokeAsync(string pptxPresentationBase64, InsertPitchbookPowerPointSlidesOptions options = null)
        {
            if (pptxPresentationBase64 == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(pptxPresentationBase64));
            }

            // Missing options are replaced by an options object built from three nulls, so the
            // shim never receives a null options argument.
            await _dmShim.InsertPitchbookPowerPointSlidesFromBase64Async(pptxPresentationBase64, options ?? new InsertPitchbookPowerPointSlidesOptions(null, null, null));
            return null;
        }
    }
}
