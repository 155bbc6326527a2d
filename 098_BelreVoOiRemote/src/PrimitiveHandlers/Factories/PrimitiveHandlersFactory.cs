/*
 * Assembles the primitive handlers offered to a hosted web surface by joining the output of four
 * sub-factories. The static Create reads the host application type from OfficeApplicationGlobals
 * to pick the spreadsheet, presentation or document factory. It then builds the dialog, sidebar
 * and user-filesystem factories, with the dialog and sidebar ones sharing one HostContextProvider.
 * Each public method calls three sub-factories immediately and joins their results lazily with
 * Concat: Office handlers first, then dialog or sidebar handlers, then file-system handlers.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.HostContext.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Dialog;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Sidebar;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.UserFileSystem;
using BelreVo.OiRemote.PrimitiveHandlers.Factories.Word;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Dialog;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Sidebar;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.OiRemote.Windows.Services;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories
{
    /// <summary>
    /// Desktop primitives handlers factory
    /// </summary>
    public class PrimitiveHandlersFactory : IPrimitiveHandlersFactory
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards. The dialog and sidebar factories
        /// are each used by only one of the two public methods, while the Office and file-system
        /// factories feed both.
        /// </summary>
        private readonly IDialogPrimitivesHandlersFactory _dialogPrimitivesHandlersFactory;
        private readonly ISidebarPrimitivesHandlersFactory _sidebarPrimitivesHandlersFactory;
        private readonly IOfficePrimitivesHandlersFactory _officePrimitivesHandlersFactory;
        private readonly IUserFileSystemPrimitiveHandlersFactory _userFileSystemPrimitiveHandlersFactory;

        /// <summary>
        /// Creates PrimitiveHandlersFactory.
        /// </summary>
        /// <param name="coiDirector">CoiDirector instance</param>
        /// <returns>PrimitiveHandlersFactory</returns>
        public static IPrimitiveHandlersFactory Create(ICoiDirectorInternal coiDirector)
        {
            // Assigned in each switch branch that does not throw, so it is definitely assigned
            // before the constructor call below.
            IOfficePrimitivesHandlersFactory officePrimitiveHandlerFactory;

            // Any app type other than the three handled here ends in ArgumentOutOfRangeException
            // before any sub-factory is built. The Word branch also throws
            // InvalidOperationException if the director's application is not a Word Application.
            switch (OfficeApplicationGlobals.Instance.HostContextAppType)
            {
                case HostContext.Enums.HostContextAppType.Spreadsheet:
                    officePrimitiveHandlerFactory = ExcelPrimitiveHandlersFactory.Create(coiDirector);
                    break;

                case HostContext.Enums.HostContextAppType.Presentation:
                    officePrimitiveHandlerFactory = PowerPointPrimitiveHandlersFactory.Create(coiDirector);
                    break;

                case HostContext.Enums.HostContextAppType.Document:
                    officePrimitiveHandlerFactory = WordPrimitiveHandlersFactory.Create(coiDirector);
                    break;

                default:
                    throw new ArgumentOutOfRangeException();
            }

            // A single provider instance is handed to both the dialog and the sidebar factories,
            // so host-context handlers on either surface read from the same object.
            var hostContextProvider = new HostContextProvider();

            return new PrimitiveHandlersFactory(
                new DialogPrimitiveHandlersFactory(hostContextProvider, new ApplicationCurrentDispatcher()),
                new SidebarPrimitiveHandlersFactory(hostContextProvider),
                officePrimitiveHandlerFactory,
                new UserFileSystemPrimitiveHandlersFactory(OfficeApplicationGlobals.Instance.OfficeApp));
        }

        /// <summary>
        /// Create is the public route; this constructor takes ready-made sub-factories and rejects
        /// any null with an ArgumentNullException naming the parameter.
        /// </summary>
        internal PrimitiveHandlersFactory(
            IDialogPrimitivesHandlersFactory dialogPrimitivesHandlersFactory,
            ISidebarPrimitivesHandlersFactory sidebarPrimitivesHandlersFactory,
            IOfficePrimitivesHandlersFactory officePrimitivesHandlersFactory,
            IUserFileSystemPrimitiveHandlersFactory userFileSystemPrimitivesHandlersFactory)
        {
            _dialogPrimitivesHandlersFactory =
                dialogPrimitivesHandlersFactory ?? throw new ArgumentNullException(nameof(dialogPrimitivesHandlersFactory));
            _sidebarPrimitivesHandlersFactory =
                sidebarPrimitivesHandlersFactory ?? throw new ArgumentNullException(nameof(sidebarPrimitivesHandlersFactory));
            _officePrimitivesHandlersFactory =
                officePrimitivesHandlersFactory ?? throw new ArgumentNullException(nameof(officePrimitivesHandlersFactory));
            _userFileSystemPrimitiveHandlersFactory =
                userFileSystemPrimitivesHandlersFactory ?? throw new ArgumentNullException(nameof(userFileSystemPrimitivesHandlersFactory));
        }

        /// <summary>
        /// Desktop webbrowser primitives handlers.
        /// </summary>
        /// <returns>List of IPrimitiveHandler</returns>
        public IEnumerable<IPrimitiveHandler> CreateDialogPrimitiveHandlers(IOiRemoteWindow window)
        {
            // The three CreatePrimitiveHandlers calls run as soon as this method runs, but
            // enumerating the joined sequence is deferred. For Word the Office part is empty, so
            // the result starts with the dialog handlers.
            return _officePrimitivesHandlersFactory
                .CreatePrimitiveHandlers()
                .Concat(_dialogPrimitivesHandlersFactory.CreatePrimitiveHandlers(window))
                .Concat(_userFileSystemPrimitiveHandlersFactory.CreatePrimitiveHandlers());
        }

        /// <summary>
        /// Desktop sidebar primitives handlers.
        /// </summary>
        /// <returns>List of IPrimitiveHandler</returns>
        public IEnumerable<IPrimitiveHandler> CreateSidebarPrimitiveHandlers(
            ISidebarPaneStatusShim paneStatusShim, IContextChangedSubscriptionShim contextChangedSubscriptionShim)
        {
            // Same layout as the dialog path, with the sidebar handlers in the middle. A null
            // paneStatusShim makes the sidebar factory throw during this call, not later on
            // enumeration.
            return _officePrimitivesHandlersFactory
                .CreatePrimitiveHandlers()
                .Concat(_sidebarPrimitivesHandlersFactory.CreatePrimitiveHandlers(paneStatusShim, contextChangedSubscriptionShim))
                .Concat(_userFileSystemPrimitiveHandlersFactory.CreatePrimitiveHandlers());
        }
    }
}
