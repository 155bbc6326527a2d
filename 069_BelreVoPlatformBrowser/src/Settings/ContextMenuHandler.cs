using System;
using BelreVo.ContextMenuModel;
using BelreVo.Interop.Browser;
using Button = BelreVo.ContextMenuModel.Button;
using BelreVo.Interop.BrowserMp.Ax;
using Clipboard = System.Windows.Clipboard;
using BelreVo.Utilities.Atlas;
using Point = System.Drawing.Point;
using Size = System.Windows.Size;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Implementation of BaseContextMenuHandler that creates and shows the context menu shown by Atlas.
    /// </summary>
    public partial class ContextMenuHandler : BaseContextMenuHandler
    {
        /// <summary>
        /// Holds the custom entries last set by the page, either a script object or a nested array;
        /// null means no custom entries until the next setCustomItems call.
        /// </summary>
        private object? defaultEntries;

        /// <summary>
        /// Captured once at construction, so a later change to the window's dev option setting is
        /// not seen by this handler.
        /// </summary>
        private readonly bool shouldShowDevOptions;
        private readonly BrowserWindow browserWindow;
        private readonly BrowserAxHost browserAxHost;

        public ContextMenuHandler(BrowserWindow browserWindow, BrowserAxHost browserAxHost)
        {
            this.browserWindow = browserWindow;
            this.browserAxHost = browserAxHost;

            shouldShowDevOptions = browserWindow.AreDevOptionsEnabled;

            // Subscribing here ties the handler to the host's lifetime; the handler is never
            // unsubscribed in this class.
            browserAxHost.ContextMenuEx += BrowserAxHost_ContextMenuEx;
        }

        private bool CanGoBack { get; set; }

        private bool CanGoForward { get; set; }

        /// <summary>
        /// Override this to clear the list of custom menu entries (used by JSServer.setCustomItems(),) should
        /// JSServer.setCustomItems not have been called since the last page load.
        /// </summary>
        public override void ClearDefaultMenuEntries() => defaultEntries = null;

        /// <summary>
        /// Implementation of BaseContextMenuHandler's JSServer_SetCustomItems.
        /// </summary>
        public override void JSServer_SetCustomItems(Array arguments, ref object result)
        {
            // Only the first argument is kept and replaces any earlier entries, so each call
            // overwrites rather than appends.
            defaultEntries = arguments.GetValue(0);
        }

        /// <summary>
        /// Implementation of BaseContextMenuHandler's JSServer_ShowAt. This is one way the right click menu is shown
        /// in Atlas. A JSFunction is provided as an argument to JSServer.showAt(), which is typically implemented at
        /// the window layer because window has the logic around bridging API calls from embedded apps to the
        /// containing window. When the embedded app receives a contextmenu event from the browser, it can call
        /// JSServer.showAt with the X and Y coordinates of where the menu should be displayed and it will be shown
        /// at that location.
        /// </summary>
        public override void JSServer_ShowAt(Array arguments)
        {
            // If the array is not an object array, args is null and reading Length below throws.
            var args = arguments as object[];

            var argsLen = args.Length;
            // Both coordinates are required; with fewer than two arguments the call is ignored
            // silently.
            if (argsLen < 2)
            {
                return;
            }

            // Only boxed doubles pass; an integer coordinate such as 10 gives null and the menu is
            // not shown.
            var x = args[0] as double?;
            var y = args[1] as double?;

            if (x is not null && y is not null)
            {
                var menuContext = new MenuContext(); // Nothing to specify regarding links or images.
                // A third argument overrides the stored entries for this one call only; it is not
                // saved into defaultEntries.
                var additionalEntries = (argsLen >= 3) ? args[2] : defaultEntries;

                ShowContextMenu(menuContext, additionalEntries);
            }
        }

        /// <summary>
        /// Used by <see cref="BrowserWindow" /> to notify the context menu handler that the browser navigation state has changed.
        /// This method stores this state which is used when generating the context menu.
        /// </summary>
        public override void OnNavStateChanged(bool canGoBack, bool canGoForward)
        {
            // Stored for the menu build; the basic menu entries are expected to read these values.
            CanGoBack = canGoBack;
            CanGoForward = canGoForward;
        }

        /// <summary>
        /// Event handler for the browser's event for showing the context menu. This method builds the context
        /// menu and show it at the current mouse position.
        /// </summary>
        private void BrowserAxHost_ContextMenuEx(object? sender, _DBrowserEvents_ContextMenuExEvent e)
        {
            // The event context carries the type and capability flags, so edit commands follow
            // what the page element allows.
            MenuContext menuContext = new MenuContextEx(e);

            // No per-event entries are passed, so the stored defaultEntries are used if present.
            ShowContextMenu(menuContext, null);
        }

        /// <summary>
        /// Common code for all cases of outputting the context menu. This method builds the context menu given
        /// the context and prefix entries. It positions and shows the menu near the mouse position.
        /// </summary>
        private void ShowContextMenu(MenuContext context, object? additionalEntries)
        {
            // A fresh menu is built on every request, so entries from an earlier showing never
            // carry over.
            Menu contextMenu = new Menu();

            // use the prefix entries from a call to JSServer.setCustomItems if the call has been made, otherwise
            // use the prefix entries from the event handler (if applicable)
            additionalEntries ??= defaultEntries;

            // Custom entries always come first, followed by a separator before the standard
            // entries.
            if (additionalEntries != null)
            {
                AddAdditionalEntries(contextMenu, additionalEntries);
                contextMenu.AddSeparator();
            }
            // Editable elements get the edit commands instead of the basic entries, never both.
            if ((context.TypeFlags & MenuElementBits.MENU_TYPE_EDITABLE) != 0)
            {
                AddEditableMenuTypeEntries(contextMenu, context);
            }
            else
            {
                AddBasicMenuEntries(contextMenu, context);
            }

            // Lets derived code adjust the finished menu before it is positioned and shown.
            OnContextMenuCreated(contextMenu);

            // Placement approach: put menu at mouse position
            Point mousePosition = System.Windows.Forms.Control.MousePosition;
            // The mouse position is in screen pixels and is converted to window coordinates before
            // placing the menu.
            var mousePositionInBrowserWindow = browserWindow.PointFromScreen(new System.Windows.Point(mousePosition.X, mousePosition.Y));
            // A 1 by 1 rectangle anchors the menu at the cursor point itself.
            var rect = new System.Windows.Rect(mousePositionInBrowserWindow, new Size(1, 1));
            // Arrange must run before Show so the menu opens at the new anchor rather than the
            // previous one.
            browserWindow.contextMenu.Arrange(rect);
            browserWindow.contextMenu.Show(contextMenu);
           
        }

        private void AddEditableMenuTypeEntries(Menu menu, MenuContext context)
        {
            AppendMenuElement(
                menu, "Undo", browserWindow.Undo, (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_UNDO) != 0);
            AppendMenuElement(
                menu, "Redo", browserWindow.Redo, (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_REDO) != 0);

            menu.AddSeparator();
            AppendMenuElement(
                menu, "Cut", browserWindow.Cut, (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_CUT) != 0);
            AppendMenuElement(
                menu, "Copy", browserWindow.Copy, (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_COPY) != 0);
            AppendMenuElement(
                menu, "Paste", browserWindow.Paste, (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_PASTE) != 0);
            AppendMenuElement(
                menu,
                "Delete",
                browserWindow.Delete,
                (context.Capabilities & MenuCapabilityBits.MENU_CAPABILITY_DELETE) != 0);

            menu.AddSeparator();
            // Select All stays enabled whatever capability flags the element reports.
            AppendMenuElement(menu, "Select All", browserWindow.SelectAll, enabled: true);
        }

        private void AddZoomMenuEntries(Menu menu)
        {
            // Zoom commands go in a submenu and do not depend on the menu context.
            var zoomMenu = menu.ManagedAddMenu("Zoom");
            AppendMenuElement(zoomMenu, "Zoom In", () => browserWindow.ZoomIn(), enabled: true);
            AppendMenuElement(zoomMenu, "Reset Zoom", () => browserWindow.ZoomReset(), enabled: true);
            AppendMenuElement(zoomMenu, "Zoom Out", () => browserWindow.ZoomOut(), enabled: true);
        }

        /// <summary>
        /// Appends the additional menu entries to the current menu. Additional menu entries can be passed to
        /// this handler via registered event handler calls or via a javascript API called JSServer.setCustomItems.
        /// Currently expected format of these entries is as demonstrated in browserapp.js.
        /// </summary>
        private void AddAdditionalEntries(Menu menu, object additionalEntries)
        {
            // Script objects come from setCustomItems and arrays from the event path; any other
            // type is logged and adds nothing.
            if (additionalEntries is IJavaScriptObject jso) // From JSAPI invocation of JSServer.setCustomItems
            {
                ParseMenuEntriesAsIJavaScriptObject(menu, jso);
            }
            else if (additionalEntries is object[] additionalEntriesAsArray) // From browser context menu event)
            {
                ParseMenuEntriesAsArray(menu, additionalEntriesAsArray);
            }
            else
            {
                Log.Warn("AddAdditionalEntries: Type of additionalEntries is unrecognized.");
            }
        }

        private void ParseMenuEntriesAsIJavaScriptObject(Menu menu, IJavaScriptObject menuEntriesObject)
        {
            // If the key list is not a string array, keys is null and the loop throws.
            var keys = menuEntriesObject.GetKeys() as string[];
            foreach (var key in keys)
            {
                var entry = menuEntriesObject.GetValue(key);
                // A function becomes a clickable entry and an object becomes a submenu, so the
                // nesting depth follows the page's object.
                if (entry is IJavaScriptFunction jsFunction) // From JSAPI invocation of JSServer.setCustomItems.
                {
                    var menuCallback = CreateJSMenuCallback(jsFunction);
                    AppendMenuElement(menu, key, menuCallback, enabled: true);
                }
                else if (entry is IJavaScriptObject nestedJso) // From JSAPI invocation of JSServer.setCustomItems.
                {
                    var nestedMenu = menu.ManagedAddMenu(key);
                    ParseMenuEntriesAsIJavaScriptObject(nestedMenu, nestedJso);
                }
                else
                {
                    // Entries of an unknown type are logged and skipped, and the rest of the keys
                    // are still added.
                    Log.Error(
                        "AddAdditionalEntries: IJavaScriptObject.GetValue() returned unrecognized value type.");
                }
            }
        }

        private void ParseMenuEntriesAsArray(Menu menu, object[] entriesArray)
        {
            foreach (var entry in entriesArray)
            {
                // Each entry must be a two-element array with a string label; anything else is
                // skipped without a log.
                if (entry is not object[] { Length: 2 } pair ||
                    pair[0] is not string labelAsString)
                {
                    continue;
                }

                var actionOrSubMenu = pair[1];

                // From browser context menu event.
                if (actionOrSubMenu is string action)
                {
                    void HandleMenuAction()
                        => browserAxHost.Execute(action);

                    AppendMenuElement(menu, labelAsString, HandleMenuAction, enabled: true);
                }
                else if (actionOrSubMenu is object[] nestedArray)
                {
                    // A nested array becomes a submenu, parsed recursively with the same pair
                    // rules.
                    var nestedMenu = menu.ManagedAddMenu(labelAsString);
                    ParseMenuEntriesAsArray(nestedMenu, nestedArray);
                }
            }
        }

        private static void AppendMenuElement(Menu menu, string label, MenuCallback action, bool enabled)
        {
            var menuItem = menu.ManagedAddButton(label);
            // Each new button gets exactly one click handler, which invokes the callback.
            menuItem.ManagedOnClick += action.Invoke;
            menuItem.Enabled = enabled;
        }

        private static MenuCallback CreateJSMenuCallback(IJavaScriptFunction jsFunction)
        {
            return () =>
            {
                try
                {
                    // Runs asynchronously with no arguments; only errors thrown by the call itself
                    // are caught here.
                    jsFunction.AsyncExecute(arguments: new object[] { });
                }
                catch (Exception e)
                {
                    // Logging instead of rethrowing keeps a failing page callback from breaking
                    // menu handling.
                    Log.Error("CreateMenuCallback: failed to execute IJavaScriptFunction.", e);
                }
            };
        }

        /// <summary>
        /// Defines a function a menu can invoke.
        /// </summary>
        private delegate void MenuCallback();

        /// <summary>
        /// Uses menu context data passed to a handler via a custom API
        /// </summary>
        private class MenuContext
        {
            /// <summary>
            /// Defaults mean no edit capabilities and a plain page type, so an API-opened menu
            /// always shows the basic entries.
            /// </summary>
            public virtual MenuCapabilityBits Capabilities { get; } = 0;

            public virtual MenuElementBits TypeFlags { get; } = MenuElementBits.MENU_TYPE_PAGE;

            public virtual string? LinkUrl { get; }

            public virtual string? ImageUrl { get; }
        }

        /// <summary>
        /// Uses menu context data passed to a handler via the actual context menu event.
        /// </summary>
        private class MenuContextEx : MenuContext
        {
            /// <summary>
            /// Assumes the event context is an object array with at least ten elements; a shorter
            /// array throws when a flag is read.
            /// </summary>
            private object[] args;
            private const int INDEX_MENU_CAPABILITY_FLAGS = 9;
            private const int INDEX_IMAGE_URL = 4;
            private const int INDEX_LINK_URL = 3;
            private const int INDEX_MENU_TYPE_FLAGS = 0;

            public MenuContextEx(_DBrowserEvents_ContextMenuExEvent e)
            {
                args = e.context as object[];
            }

            /// <summary>
            /// The flags are read on every access rather than stored once.
            /// </summary>
            public override MenuCapabilityBits Capabilities => (MenuCapabilityBits)args[INDEX_MENU_CAPABILITY_FLAGS];

            public override MenuElementBits TypeFlags => (MenuElementBits)args[INDEX_MENU_TYPE_FLAGS];

            public override string? LinkUrl => args[INDEX_LINK_URL] as string;

            public override string? ImageUrl => args[INDEX_IMAGE_URL] as string;
        }
    }
}
