using System.Collections.Generic;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Sidebar
{
    /// <summary>
    /// Provides unified abstract enumerable of sidebar context-specific IPrimitiveHandler objects, based
    /// on the current execution context.
    /// </summary>
    interface ISidebarPrimitivesHandlersFactory
    {
        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all primitive handlers that can work within the sidebar context (without knowledge of
        /// the executing Office application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers(ISidebarPaneStatusShim paneStatusShim, IContextChangedSubscriptionShim contextChangedSubscriptionShim);
    }
}
