/*
 * Switches a shape to another smart component by forwarding to the DM shim and returning the
 * ShapeRef array it produces. The shape reference and the component name are both required. Null
 * for either raises ArgumentNullPrimitiveException before the shim is called. An empty component
 * name is not rejected here.
 */
using System;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class SwitchSmartComponentHandler : IPrimitiveHandler
    {
        private readonly IPresentationSwitchSmartComponentShim _dmShim;

        /// <inheritdoc />
        public string Name => "presentation.switchSmartComponent";

        public SwitchSmartComponentHandler(IPresentationSwitchSmartComponentShim dmCoiCom)
        {
            _dmShim = dmCoiCom ?? throw new ArgumentNullException(nameof(dmCoiCom));
        }

        public ShapeRef[] Invoke(ShapeRef shape, string selectedComponent)
        {
            if (shape == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(shape));
            }

            if (selectedComponent == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(selectedComponent));
            }

            return _dmShim.PerformSwitchSmartComponent(shape, selectedComponent);
        }
    }
}
