using System.Collections.Generic;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    /// <summary>
    /// Provides unified abstract enumerable of IPrimitiveHandler objects, depending on which
    /// context the handler could be executed (in a dialog or sidebar window).
    /// </summary>
    public interface IPrimitiveHandlersFactory
    {
        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all primitive handlers that can work within the dialog context (without knowledge of
        /// the executing Office application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreateDialogPrimitiveHandlers(IOiRemoteWindow window);

        /// <summary>
        /// Produces an enumerable list of <see cref="IPrimitiveHandler"/> objects, representing
        /// all primitive handlers that can work within the sidebar context (without knowledge of
        /// the executing Office application).
        /// </summary>
        /// <returns>An enumerable list of <see cref="IPrimitiveHandler"/> objects.</returns>
        IEnumerable<IPrimitiveHandler> CreateSidebarPrimitiveHandlers(
            ISidebarPaneStatusShim paneStatusShim,
            IContextChangedSubscriptionShim contextChangedSubscriptionShim);
    }
}
