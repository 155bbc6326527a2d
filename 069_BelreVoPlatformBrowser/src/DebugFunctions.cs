/*
 * Exposes one promise-based script hook, forceGC in the PromisesBrowserDebug namespace, which asks
 * the hosted browser to force a garbage collection. The callback ignores its arguments and leaves
 * the result untouched.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;
namespace BelreVo.Platform.Browser
{
	internal class DebugFunctions : FunctionNotary
	{
		private static class JSHook
		{
			public static readonly string ForceGarbageCollection = "forceGC";
		}

		private readonly BrowserAxHost browser;
		public DebugFunctions(BrowserAxHost browser)
		{
			this.browser = browser;
		}

		private void JSForceGC(Array arguments, ref object result)
		{
			browser.ForceGarbageCollection();
		}
		public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
		{
			registry.RegisterFunction(JSHook.ForceGarbageCollection, JSNamespace.PromisesBrowserDebug, JSForceGC);
		}
	}
}
