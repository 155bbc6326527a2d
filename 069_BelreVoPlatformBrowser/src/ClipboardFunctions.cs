/*
 * Exposes one promise-based script hook, setClipboardData in the PromiseClipboard namespace, which
 * hands a script object to the clipboard handler as a dictionary of format names to data. Nothing
 * is added to the plain function registry.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
	public class ClipboardFunctions : FunctionNotary
	{
		private readonly ClipboardHandler clipboardHandler;

		[SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
		public static readonly string SetClipboardData = "setClipboardData";
		public ClipboardFunctions(ClipboardHandler handler)
		{
			clipboardHandler = handler;
		}
		public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
		{
		}
		public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
		{
			registry.RegisterFunction(SetClipboardData, JSNamespace.PromiseClipboard, JSSetClipboardData);
		}
		private void JSSetClipboardData(Array arguments, ref object result)
		{
			// Only the first argument is read, and the result is left untouched; a
			// non-JavaScriptObject argument makes the as-cast yield null, so ToDictionary then
			// throws.
			JavaScriptObject javaScriptObject = arguments.GetValue(0) as JavaScriptObject;
			clipboardHandler.SetClipboardData(javaScriptObject.ToDictionary());
		}
	}
}
