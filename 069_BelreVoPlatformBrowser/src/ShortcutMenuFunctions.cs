/*
 * Exposes two JavaScript functions in the shortcuts namespace. getShortcuts returns whatever the
 * delegate returns, which is null with the null delegate. launchShortcutManager ignores its
 * arguments and returns nothing.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ShortcutMenuFunctions : FunctionNotary
    {
        private static readonly string getShortcuts = "getShortcuts";
        private static readonly string launchShortcutManager = "launchShortcutManager";
        private readonly ShortcutMenuFunctionsDelegate shortcutMenuFunctions;

        public ShortcutMenuFunctions(ShortcutMenuFunctionsDelegate shortcutMenuFunctions)
        {
            this.shortcutMenuFunctions = shortcutMenuFunctions;
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            // GetShortcuts takes a ref result and LaunchShortcutManager does not, so only the
            // first passes a value back to JavaScript.
            registry.RegisterFunction(getShortcuts, JSNamespace.PromiseShortcuts, this.GetShortcuts);
            registry.RegisterFunction(launchShortcutManager, JSNamespace.PromiseShortcuts, this.LaunchShortcutManager);
        }

        private void GetShortcuts(Array arguments, ref object result)
        {
            result = this.shortcutMenuFunctions.GetShortcuts();
        }

        private void LaunchShortcutManager(Array arguments)
        {
            this.shortcutMenuFunctions.LaunchShortcutManager();
        }
    }
}
