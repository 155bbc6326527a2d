/*
 * Base for context menu handlers. It registers one script hook, showAt in the promises context
 * menu namespace, and leaves showing the menu, custom items and navigation state to subclasses.
 * Subclasses call OnContextMenuCreated to notify listeners of each menu they build.
 */
using BelreVo.ContextMenuModel;
using BelreVo.Platform.Browser.JavascriptRegistration;
using System;

namespace BelreVo.Platform.Browser
{
    public abstract class BaseContextMenuHandler : FunctionNotary
    {
        private static class JSHook
        {
            public static readonly string ShowAt = "showAt";
            public static readonly string ContextMenu = "showContextMenu";
            public static readonly string SetCustomItems = "setCustomItems";
            public static readonly string SetupDefaultContextMenu = "setupDefaultContextMenu";
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            // Binds the abstract JSServer_ShowAt, so the subclass implementation answers the
            // script call.
            registry.RegisterFunction(JSHook.ShowAt, JSNamespace.PromisesContextMenu, JSServer_ShowAt);
        }

        public abstract void ClearDefaultMenuEntries();
        public abstract void JSServer_SetCustomItems(Array arguments, ref object result);
        public abstract void JSServer_ShowAt(Array arguments);
        public abstract void OnNavStateChanged(bool canGoBack, bool canGoForward);

        public event BrowserWindow.ContextMenuCreatedHandler ContextMenuCreated;

        protected void OnContextMenuCreated(Menu menu)
        {
            // The null check skips raising the event when nobody has subscribed.
            if (this.ContextMenuCreated != null)
            {
                this.ContextMenuCreated(menu);
            }
        }
    }
}
