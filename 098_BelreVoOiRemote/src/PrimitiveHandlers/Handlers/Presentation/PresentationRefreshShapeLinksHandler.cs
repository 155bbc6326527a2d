/*
 * Refreshes the links of the given shapes by passing them to the DM shim's
 * UpdateLinkItemsForOIRemote and returning its result. A null shape array is rejected with
 * ArgumentNullPrimitiveException. Missing options become a default RefreshShapeLinksOptions, so
 * the shim always receives an instance.
 */
using System;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class PresentationRefreshShapeLinksHandler : IPrimitiveHandler
    {
        private readonly IPresentationRefreshShapeLinksShim _dmShim;

        /// <inheritdoc />
        public string Name => "presentation.refreshShapeLinks";

        public PresentationRefreshShapeLinksHandler(IPresentationRefreshShapeLinksShim dmCoiCom)
        {
            _dmShim = dmCoiCom ?? throw new ArgumentNullException(nameof(dmCoiCom));
        }

        public RefreshShapeLinksResult Invoke(ShapeRef[] shapeRefs, RefreshShapeLinksOptions options = null)
        {
            if (shapeRefs == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(shapeRefs));
            }

            return _dmShim.UpdateLinkItemsForOIRemote(shapeRefs, options ?? new RefreshShapeLinksOptions());
        }

    }
}
