/*
 * Exposes the browser's actions to the page as promise functions. Each action is wrapped by
 * Register in a delegate that ignores the page's arguments and is registered in the internal
 * browser namespace, and in the public one too when flagged. Only setFocus reads an argument, so
 * it is wrapped separately.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Lets the page run the browser's actions: editing, zoom, loading, navigation, printing and
    /// refreshing in the browser namespace, public as well; the developer tools internally only.
    /// </summary>
    internal class BrowserActionsNotary : FunctionNotary
    {
        private readonly BrowserActions actions;

        public BrowserActionsNotary(BrowserActions actions)
        {
            this.actions = actions;
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            Register(registry, "copy", actions.Copy, true);
            Register(registry, "cut", actions.Cut, true);
            Register(registry, "paste", actions.Paste, true);
            Register(registry, "delete", actions.Delete, true);
            Register(registry, "selectAll", actions.SelectAll, true);
            Register(registry, "undo", actions.Undo, true);
            Register(registry, "redo", actions.Redo, true);
            Register(registry, "zoomIn", actions.ZoomIn, true);
            Register(registry, "zoomOut", actions.ZoomOut, true);
            Register(registry, "zoomReset", actions.ZoomReset, true);
            Register(registry, "reload", actions.Reload, true);
            Register(registry, "forceReload", actions.ForceReload, true);
            Register(registry, "stop", actions.Stop, true);
            // The explicit cast runs during registration, so an actions object that is not a
            // RefreshActions fails here rather than when the page calls refresh.
            Register(registry, "refresh", ((RefreshActions)actions).RefreshFromUserInteraction, true);
            Register(registry, "goBack", actions.GoBack, true);
            Register(registry, "goForward", actions.GoForward, true);
            Register(registry, "print", actions.Print, true);
            // Passing false keeps these two out of the public namespace.
            Register(registry, "launchInspector", actions.LaunchInspector, false);
            Register(registry, "viewSource", actions.ViewSource, false);
            // The first argument says whether the browser takes the focus (true) or gives it up.
            System.Action<Array> setFocus = arguments => actions.SetFocus(arguments.Length == 0 || !(arguments.GetValue(0) is bool) || (bool)arguments.GetValue(0));
            // A call with no arguments or a non-boolean first argument such as "yes" counts as
            // true, so only an explicit false gives up the focus.
            registry.RegisterFunction("setFocus", JSNamespace.PromisesBrowser, setFocus);
            registry.RegisterPublicFunction("setFocus", JSNamespace.PublicPromisesBrowser, setFocus);
        }

        private static void Register(PromiseFunctionRegistry registry, string name, Action action, bool isPublic)
        {
            // The one delegate is shared by both namespaces and drops whatever arguments the page
            // passes.
            System.Action<Array> function = arguments => action();
            registry.RegisterFunction(name, JSNamespace.PromisesBrowser, function);
            if (isPublic)
            {
                registry.RegisterPublicFunction(name, JSNamespace.PublicPromisesBrowser, function);
            }
        }
    }
}
