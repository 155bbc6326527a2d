using System;
using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.Shims.Services
{
    /// <summary>
    /// Shim implementation that wraps IDMPreslinkPptPitchbookiGlobal.SwitchSmartComponent.
    /// This encapsulates the call to the Pitchbook VBA interface so it can be
    /// mocked for testing.
    /// </summary>
    internal class PresentationSwitchSmartComponentShim : IPresentationSwitchSmartComponentShim
    {
        private readonly IDMPreslinkPptPitchbookiGlobal _iGlobal;

        /// <summary>
        /// Initializes a new instance of the PresentationSwitchSmartComponentShim class.
        /// </summary>
        /// <param name="iGlobal">The DMPreslinkPptPitchbookiGlobal instance (obtained from <see cref="DMInterfaces.Pitchbook.Contract.Clients.DirectModelPitchbookAddIn"/>.iGlobal).</param>
        public PresentationSwitchSmartComponentShim(IDMPreslinkPptPitchbookiGlobal iGlobal)
        {
            // Rejecting null here lets the wrapper method call the interface without guarding.
            _iGlobal = iGlobal ?? throw new ArgumentNullException(nameof(iGlobal));
        }

        /// <summary>
        /// Invokes the internal DMPresLinkPPT.iGlobal.SwitchSmartComponent method.
        /// </summary>
        /// <param name="shape">The shape ref of the smart component shape to modify.</param>
        /// <param name="selectedComponent">The name of the component to select.</param>
        /// <returns>An array of Shape Ref objects, or null.</returns>
        public ShapeRef[] PerformSwitchSmartComponent(ShapeRef shape, string selectedComponent)
        {
            // Callers see only InvalidOperationException, with the host's exception as
            // InnerException; a null return from the interface is passed through as is.
            try
            {
                return _iGlobal.SwitchSmartComponent(shape, selectedComponent);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.SwitchSmartComponent", ex);
            }
        }
    }
}
