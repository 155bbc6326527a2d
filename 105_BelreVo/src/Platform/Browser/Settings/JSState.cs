/*
 * Lets JavaScript store and fetch entries of a BrowserState under the controller namespace. The
 * write hook passes a key and value straight to SetValue. The read hook returns the stored value
 * converted to a JavaScript object.
 */
using System;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Represents the IAPIFunctionContainer that holds the jsHooks originating from the WHF
    /// </summary>
    public class JSState : FunctionNotary
    {
        private static class JSHook
        {
            public static readonly string WriteState = "writeState";
            public static readonly string ReadState = "readState";
            public static readonly string WriteControllerState = "writeToController";
            public static readonly string ReadControllerState = "readFromController";
        }

        private readonly BrowserState browserState;

        public JSState(BrowserState browserState)
        {
            this.browserState = browserState;
        }

        public void JSWriteToControllerState(
            Array arguments,
            ref object result)
        {
            // Set to false first because result is passed by reference: if SetValue throws, the
            // caller is left holding false. True is assigned only after SetValue returns.
            result = false;

            var key = arguments.GetValue(0) as string;
            var state = arguments.GetValue(1);

            this.browserState.SetValue(key, state);

            result = true;
        }

        public void JSReadFromControllerState(
            Array arguments,
            ref object result)
        {
            // The key may arrive as a string or as an array whose first element is a string.
            // Anything else, a missing key, or a null stored value leaves result untouched.
            var firstArgument = arguments.GetValue(0);
            string key = null;

            if (firstArgument is string)
            {
                key = firstArgument as string;
            }
            else if (firstArgument is Array)
            {
                var keyList = firstArgument as Array;
                if (keyList.Length > 0 && keyList.GetValue(0) is string)
                {
                    key = keyList.GetValue(0) as string;
                }
            }

            if (!string.IsNullOrEmpty(key))
            {
                // ContainsKey is checked first because GetValue on BrowserStructuredState throws
                // KeyNotFoundException for a missing key.
                object state = this.browserState.ContainsKey(key) ? this.browserState.GetValue(key) : null;
                if (state != null)
                {
                    result = JavaScriptObjectBuilder.FromObject(state);
                }
            }
        }

        public void RegisterPromiseFunctionsWithRegistry(
             PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(JSHook.WriteState, JSNamespace.PromisesController, JSWriteToControllerState);
            registry.RegisterFunction(JSHook.ReadState, JSNamespace.PromisesController, JSReadFromControllerState);
        }
    }
}
