using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Sidebar;
using BelreVo.OiRemote.Shims.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Sidebar.Experimental
{
    /// <summary>
    /// Provides a way to get the status of the sidebar.
    /// </summary>
    public class GetPaneStatusPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Each flag is read from the shim at call time, so the result is a snapshot that can go
        /// stale right after it is returned.
        /// </summary>
        private readonly ISidebarPaneStatusShim _shim;

        /// <summary>
        /// Creates an instance of the <see cref="GetPaneStatusPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="shim">The sidebar pane status shim.</param>
        public GetPaneStatusPrimitiveHandler(ISidebarPaneStatusShim shim)
        {
            _shim = shim ?? throw new ArgumentNullException(nameof(shim));
        }

        /// <inheritdoc />
        public string Name => "sidebar.experimental.getPaneStatus";

        /// <inheritdoc />
        public PaneStatus Invoke()
        {
            // The five properties are read one at a time and not atomically, so they can reflect
            // slightly different moments.
            return new PaneStatus
            {
                SidebarVisible = _shim.SidebarVisible,
                PaneSelected = _shim.PaneSelected,
                PaneActive = _shim.PaneActive,
                PaneTabVisible = _shim.PaneTabVisible,
                BroadcastSelectionChanged = _shim.BroadcastSelectionChanged,
            };
        }
    }
}
