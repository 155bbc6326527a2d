/*
 * Connects page-setup calls from JavaScript to print settings that subclasses keep.
 * RegisterPromiseFunctionsWithRegistry binds three hook names to private handlers under both the
 * internal and the public print-settings namespaces, so either path reaches the same handler. Each
 * handler takes the first element of the arguments array and passes it to an abstract setter. The
 * subclass stores the value, and ApplyPrintSettings later writes the stored settings into a print
 * options event.
 */
namespace BelreVo.Platform.Browser.Settings {
    using System;

    using BelreVo.Interop.BrowserMp.Ax;
    using JavascriptRegistration;

    public abstract class BasePrintSettings : FunctionNotary {

        /// <summary>
        /// JS functions used by the print settings overrides
        /// </summary>
        private static class JSHook {
            public static readonly string SetPageOrientation = "setPageOrientation";
            public static readonly string SetPageSize = "setPageSize";
            public static readonly string SetPageMargins = "setPageMargins";
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry) {
            // The same three handlers are registered twice, once per namespace, so adding a hook
            // means adding it to both blocks.
            registry.RegisterFunction(JSHook.SetPageOrientation, JSNamespace.PromisesPrintSettings, JSSetPageOrientation);
            registry.RegisterFunction(JSHook.SetPageSize, JSNamespace.PromisesPrintSettings, JSSetPageSize);
            registry.RegisterFunction(JSHook.SetPageMargins, JSNamespace.PromisesPrintSettings, JSSetPageMargins);

            registry.RegisterPublicFunction(JSHook.SetPageOrientation, JSNamespace.PublicPromisesPrintSettings, JSSetPageOrientation);
            registry.RegisterPublicFunction(JSHook.SetPageSize, JSNamespace.PublicPromisesPrintSettings, JSSetPageSize);
            registry.RegisterPublicFunction(JSHook.SetPageMargins, JSNamespace.PublicPromisesPrintSettings, JSSetPageMargins);
        }

        public abstract void SetToDefaults();

        /// <summary>
        /// An empty arguments array makes GetValue(0) throw. A first argument that is not an object
        /// array reaches SetMargins as null.
        /// </summary>
        private void JSSetPageMargins(Array arguments, ref object result) {
            object[] margins = arguments.GetValue(0) as object[];
            this.SetMargins(margins);
        }

        /// <summary>
        /// A string selects the named-size overload. Anything else goes to the custom-size
        /// overload, and arrives as null if it is not an object array.
        /// </summary>
        private void JSSetPageSize(Array arguments, ref object result) {
            object val = arguments.GetValue(0);
            if (val is string) {
                this.SetSize(val as string);
            }
            else {
                this.SetSize(val as object[]);
            }
        }

        private void JSSetPageOrientation(Array arguments, ref object result) {
            string orientation = arguments.GetValue(0) as string;
            this.SetOrientation(orientation);
        }

        public abstract void SetOrientation(string orientation);
        public abstract void SetSize(object[] customSize);
        public abstract void SetSize(string type);
        public abstract void SetMargins(object[] margins);
        public abstract void ApplyPrintSettings(ref _DBrowserEvents_PrintOptionsEvent printOptionsEvent);
    }
}
