/*
 * Builds the handler list for a sidebar pane: a host-context query tagged with the Sidebar UI
 * type, a pane-status query backed by the given shim, and the pair that turns context-changed
 * notifications on and off. The enable and disable handlers receive the same subscription shim, so
 * they act on one subscription source.
 */
using BelreVo.OiRemote.HostContext.Enums;
using BelreVo.OiRemote.HostContext.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Context;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Sidebar;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Sidebar.Experimental;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Sidebar;
using BelreVo.OiRemote.Shims.Interfaces;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Sidebar
{
    internal class SidebarPrimitiveHandlersFactory : ISidebarPrimitivesHandlersFactory
    {
        /// <summary>
        /// When built through PrimitiveHandlersFactory.Create, this is the same provider instance
        /// the dialog factory uses.
        /// </summary>
        private readonly IHostContextProvider _hostContextProvider;

        public SidebarPrimitiveHandlersFactory(IHostContextProvider hostContextProvider)
        {
            _hostContextProvider = hostContextProvider ?? throw new ArgumentNullException(nameof(hostContextProvider));
        }

        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers(
            ISidebarPaneStatusShim paneStatusShim, IContextChangedSubscriptionShim contextChangedSubscriptionShim)
        {
            // A null paneStatusShim throws ArgumentNullException before any handler is built.
            if (paneStatusShim == null) throw new ArgumentNullException(nameof(paneStatusShim));

            // A new list of new handlers is built on each call.
            return new List<IPrimitiveHandler>
            {
                new GetHostContextPrimitiveHandler(_hostContextProvider, HostContextUiType.Sidebar),
                new GetPaneStatusPrimitiveHandler(paneStatusShim),
                new EnableContextChangedPrimitiveHandler(contextChangedSubscriptionShim),
                new DisableContextChangedPrimitiveHandler(contextChangedSubscriptionShim),
            };
        }
    }
}
