/*
 * Keeps old script hooks callable: print triggers the browser's print, while refreshFailed and
 * refreshSucceeded are accepted and do nothing. No promise hooks are registered.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;
namespace BelreVo.Platform.Browser
{
	internal class DeprecatedFunctions : FunctionNotary
	{
		private static class JSHook
		{
			public static readonly string RefreshFail = "refreshFailed";
			public static readonly string RefreshSucceed = "refreshSucceeded";
			public static readonly string Print = "print";
		}

		private readonly BrowserAxHost browser;
		public DeprecatedFunctions(BrowserAxHost browser)
		{
			this.browser = browser;
		}
		private void JSPrint(Array arguments)
		{
			browser.Print();
		}
		private void NoOp(Array arguments)
		{
		}
		/// <summary>
		/// Each hook is registered twice, under JSNamespace.FDS and under string.Empty, so either
		/// form of the call reaches the same handler.
		/// </summary>
		public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
		{
			registry.RegisterFunction(JSHook.Print, JSNamespace.FDS, JSPrint);
			registry.RegisterFunction(JSHook.Print, string.Empty, JSPrint);
			registry.RegisterFunction(JSHook.RefreshFail, JSNamespace.FDS, NoOp);
			registry.RegisterFunction(JSHook.RefreshFail, string.Empty, NoOp);
			registry.RegisterFunction(JSHook.RefreshSucceed, JSNamespace.FDS, NoOp);
			registry.RegisterFunction(JSHook.RefreshSucceed, string.Empty, NoOp);
		}
		public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
		{
		}
	}
}
