using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Lets the page use the window's own utilities: the find dialog, and the link to the report
    /// and identifier that are shown.
    /// </summary>
    internal class BrowserUtilityFunctions : FunctionNotary
    {
        private static class JSHook
        {
            public static readonly string ShowFindDialog = "showFindDialog";
            public static readonly string GetSyvarelLink = "getSyvarelLink";
        }

        private readonly BrowserWindow window;

        public BrowserUtilityFunctions(BrowserWindow window)
        {
            this.window = window;
        }

        private void JSShowFindDialog(Array arguments)
        {
            window.ShowFindDialog();
        }

        private void JSGetSyvarelLink(Array arguments, ref object result)
        {
            result = window.SyvarelLink;
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(JSHook.ShowFindDialog, JSNamespace.PromisesBrowser, JSShowFindDialog);
            registry.RegisterFunction(JSHook.GetSyvarelLink, JSNamespace.PromisesBrowser, JSGetSyvarelLink);
        }
    }
}
