using System;
using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.Shims.Services
{
    /// <summary>
    /// Shim implementation that wraps IDMPreslinkPptPitchbookiGlobal.RefreshShapeLinks.
    /// This encapsulates the call to the Pitchbook VBA interface so it can be
    /// mocked for testing.
    /// </summary>
    internal class PresentationRefreshShapeLinksShim : IPresentationRefreshShapeLinksShim
    {
        private readonly IDMPreslinkPptPitchbookiGlobal _iGlobal;

        /// <summary>
        /// Initializes a new instance of the PresentationRefreshShapeLinksShim class.
        /// </summary>
        /// <param name="iGlobal">The DMPreslinkPptPitchbookiGlobal instance (obtained from BelreVo.Controls.DMAddInDMInfo.iGlobal).</param>
        public PresentationRefreshShapeLinksShim(IDMPreslinkPptPitchbookiGlobal iGlobal)
        {
            // Rejecting null here lets the wrapper method call the interface without guarding.
            _iGlobal = iGlobal ?? throw new ArgumentNullException(nameof(iGlobal));
        }

        /// <summary>
        /// Invokes the internal DMPresLinkPPT.iGlobal.RefreshShapeLinks method.
        /// </summary>
        /// <param name="shapes">An array of Shape Ref objects to be refreshed.</param>
        /// <param name="options">An object containing various dm Vba options to properly perform the refresh</param>
        public RefreshShapeLinksResult UpdateLinkItemsForOIRemote(ShapeRef[] shapes, RefreshShapeLinksOptions options)
        {
            // Callers see only InvalidOperationException, with the host's exception as
            // InnerException, whatever the interface throws.
            try
            {
                return _iGlobal.UpdateLinkItemsForOIRemote(shapes, options);
            }
            catch (Exception ex)
            {
                // The message names RefreshShapeLinks, matching the other shim, so the same log
                // search finds both.
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.RefreshShapeLinks", ex);
            }
        }
    }
}
