/*
 * Builds the handler set for one dialog window: a handler that reports host context tagged with
 * the dialog UI type, and a handler that closes that window through the dispatcher. The provider
 * and dispatcher are injected once and shared by every list this factory returns. Only the window
 * changes from call to call.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.HostContext.Enums;
using BelreVo.OiRemote.HostContext.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Dialog;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Context;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Dialog;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Dialog;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Dialog
{
    /// <summary>
    /// Factory that instantiates primitive handlers
    /// </summary>
    internal class DialogPrimitiveHandlersFactory : IDialogPrimitivesHandlersFactory
    {
        private readonly IHostContextProvider _hostContextProvider;
        private readonly IDispatcher _applicationCurrentDispatcher;

        public DialogPrimitiveHandlersFactory(
            IHostContextProvider hostContextProvider,
            IDispatcher applicationCurrentDispatcher)
        {
            // Both dependencies are checked here, so CreatePrimitiveHandlers can pass them on
            // without checks of its own.
            _hostContextProvider = hostContextProvider ?? throw new ArgumentNullException(nameof(hostContextProvider));
            _applicationCurrentDispatcher = applicationCurrentDispatcher ?? throw new ArgumentNullException(nameof(applicationCurrentDispatcher));
        }

        /// <inheritdoc />
        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers(IOiRemoteWindow window)
        {
            // Only the close handler uses the window, but a null window is rejected before any
            // handler is built.
            if (window == null)
            {
                throw new ArgumentNullException(nameof(window));
            }

            return new List<IPrimitiveHandler>
            {
                new GetHostContextPrimitiveHandler(_hostContextProvider, HostContextUiType.Dialog),
                new CloseDialogPrimitiveHandler(window, _applicationCurrentDispatcher)
            };
        }
    }
}
