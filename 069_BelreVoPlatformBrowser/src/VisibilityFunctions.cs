/*
 * Exposes isVisible to JavaScript in both the internal and the public promises namespace. Both
 * return the monitor's current value, read at call time.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class VisibilityFunctions : FunctionNotary
    {
        public static readonly string IsVisibleName = "isVisible";
        private readonly WindowVisibilityMonitor visibilityMonitor;

        public VisibilityFunctions(WindowVisibilityMonitor visibilityMonitor)
        {
            this.visibilityMonitor = visibilityMonitor;
        }

        /// <summary>
        /// This method registers nothing; all functions go through the promise registry.
        /// </summary>
        public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
        {
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(IsVisibleName, JSNamespace.PromisesController, IsVisible);
            registry.RegisterPublicFunction(IsVisibleName, JSNamespace.PublicPromisesController, IsVisible);
        }

        private void IsVisible(Array arguments, ref object result)
        {
            result = visibilityMonitor.IsVisible();
        }
    }
}
