/*
 * Exposes the custom configuration to JavaScript as two functions in the controller namespace. One
 * returns the value for a single key, the other the whole argument map converted to a JavaScript
 * object.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Represents the IAPIFunctionContainer that holds the jsHooks originating from the WHF specifically for browser arguments
    /// </summary>
    public class JSCustomArguments : FunctionNotary
    {
        private static class JSHook
        {
            public static readonly string LoadArg = "loadArg";
            public static readonly string LoadArgs = "loadArgs";
        }

        private readonly CustomConfiguration customArguments;

        public JSCustomArguments(CustomConfiguration customArgs)
        {
            this.customArguments = customArgs;
        }

        public void LoadSingleArgument(
            System.Array arguments,
            ref object result)
        {
            // The key comes from the first argument, so the array must hold at least one element.
            // A non-string or empty key leaves result as the caller set it, and the lookup ignores
            // case through CustomConfiguration.
            var key = arguments.GetValue(0) as string;
            if (!string.IsNullOrEmpty(key))
            {
                result = this.customArguments.GetCustomArgument(key);
            }
        }

        public void LoadAllArguments(
            System.Array arguments,
            ref object result)
        {
            result = JavaScriptObjectBuilder.FromObjectWithNoSpecialCasing(this.customArguments.GetCustomArguments());
        }

        public void RegisterPromiseFunctionsWithRegistry(
            PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(JSHook.LoadArg, JSNamespace.PromisesController, LoadSingleArgument);
            registry.RegisterFunction(JSHook.LoadArgs, JSNamespace.PromisesController, LoadAllArguments);
        }
    }
}
