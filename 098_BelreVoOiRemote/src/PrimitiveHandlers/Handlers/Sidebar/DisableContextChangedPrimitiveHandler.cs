using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Sidebar
{
    /// <summary>
    /// Provides a way to disable subscription of the context changed event in the add-in.
    /// </summary>
    public class DisableContextChangedPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Disable is forwarded to the shim as is; any effect of calling it repeatedly depends on
        /// the shim.
        /// </summary>
        private readonly IContextChangedSubscriptionShim _shim;

        /// <summary>
        /// Creates an instance of the <see cref="DisableContextChangedPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="shim">The context change subscription shim.</param>
        public DisableContextChangedPrimitiveHandler(IContextChangedSubscriptionShim shim)
        {
            _shim = shim ?? throw new ArgumentNullException(nameof(shim));
        }

        /// <inheritdoc />
        public string Name => "sidebar.onSelectionChanged.disable";

        /// <inheritdoc />
        public void Invoke()
        {
            _shim.Disable();
        }
    }
}
