/*
 * Exercises the browser bridge in both directions. JSPromiseRegistryImpl dispatches a page's
 * promise call by function name and namespace to a registered delegate and settles it through the
 * success or failure function it was given. JSEventCallbackExecutor forwards host events to
 * callbacks the page stored in a JSEventCallbackRegistryImpl, while JSEventExecutor turns events
 * into script text handed to a JSExecutor. The private recorders Function, Printer and Script
 * capture what would reach the page, the browser's print and the script to run, so each assertion
 * compares recorded calls. Every test builds its own objects, so no state carries between tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.Browser;
using Xunit;

namespace BelreVo.Platform.Browser.JavascriptRegistration.Tests
{
    /// <summary>
    /// How the page reaches the host (promise functions registered by name and namespace) and how
    /// the host's events reach the page (callbacks the page set, or generated script).
    /// </summary>
    public class JavaScriptRegistrationTests
    {
        [Fact]
        public void ThePagesPromiseCallsReachTheRegisteredFunction_AndSettleItsPromise()
        {
            var announced = new List<string>();
            // The first delegate is given each function's name and namespace as it is registered,
            // and is recorded as "namespace.name" so registration can be checked; the other four
            // delegates are left as no-ops.
            var registry = new JSPromiseRegistryImpl((f, ns) => announced.Add(ns + "." + f), (p, ns, a) => { },
                (e, ns) => { }, (f, ns) => { }, (e, ns) => { });
            // The delegate hands back its value through the ref parameter; unboxing to int means
            // the call's first two arguments must be boxed ints.
            registry.RegisterFunction("add", JSNamespace.PromisesController, (Array args, ref object result) => result = (int)args.GetValue(0) + (int)args.GetValue(1));
            registry.RegisterFunction("fail", JSNamespace.PromisesController, (Array args, ref object result) => throw new InvalidOperationException("no such item"));

            var success = new Function();
            var failure = new Function();
            // The same success and failure functions serve all three calls: "add" with 2 and 3
            // settles success with 5, the throwing "fail" settles failure with its message, and
            // "missing", which has no registration, reaches neither, since each function records
            // exactly one call.
            registry.OnPromiseFunctionCalled("add", JSNamespace.PromisesController, new object[] { 2, 3 }, success, failure);
            registry.OnPromiseFunctionCalled("fail", JSNamespace.PromisesController, new object[0], success, failure);
            registry.OnPromiseFunctionCalled("missing", JSNamespace.PromisesController, new object[0], success, failure);

            // Only the two RegisterFunction calls are announced, in the order they were made.
            Assert.Equal(new[] { JSNamespace.PromisesController + ".add", JSNamespace.PromisesController + ".fail" }, announced);
            Assert.Equal(new object[] { 5 }, success.Calls.Single());
            Assert.Equal(new object[] { "no such item" }, failure.Calls.Single());
            // A second registration of an existing name in the same namespace is rejected even
            // through RegisterPublicFunction, so both registration kinds share one set of names.
            Assert.Throws<ArgumentException>(() =>
                registry.RegisterPublicFunction("add", JSNamespace.PromisesController, (Array args, ref object result) => { }));
        }

        [Fact]
        public void EventsGoToTheLastCallbackThePageSet_AndPrintFallsBackToTheBrowser()
        {
            var callbacks = new JSEventCallbackRegistryImpl();
            var printer = new Printer();
            // The executor looks up callbacks under its "widget" id, and the printer is what
            // OnPrint falls back to.
            var events = new JSEventCallbackExecutor("widget", callbacks, printer);
            var first = new Function();
            var last = new Function();
            callbacks.Set(JSEventNames.OnSave, "widget", first);
            // Setting the same event for the same id replaces the earlier callback, which is why
            // first never runs.
            callbacks.Set(JSEventNames.OnSave, "widget", last);

            events.Execute(JSEventNames.OnSave);
            // No OnClosing callback was set, so this call records nothing and throws nothing.
            events.Execute(JSEventNames.OnClosing);
            events.OnPrint();

            Assert.Empty(first.Calls);
            Assert.Equal(new object[] { null }, last.Calls.Single());
            // With no OnPrint callback the executor calls the printer once.
            Assert.Equal(1, printer.Prints);

            var onPrint = new Function();
            callbacks.Set(JSEventNames.OnPrint, "widget", onPrint);
            events.OnPrint();
            Assert.Single(onPrint.Calls);
            // Once the page sets an OnPrint callback it takes the print instead, so the printer
            // count stays at 1.
            Assert.Equal(1, printer.Prints);
        }

        [Fact]
        public void SymbolChangesReachThePageAsAnObject_OrAsScriptWithEncodedJson()
        {
            var callbacks = new JSEventCallbackRegistryImpl();
            var onSymbols = new Function();
            callbacks.Set(JSEventNames.OnSymbolsChanged, "widget", onSymbols);
            // With supportMultipleIds false only the first ticker is kept, as the single-element
            // ticker array below shows.
            var symbols = ActiveSymbolsFactory.Create(new List<string> { "O'NEIL", "ACME-US" }, SymbolSource.BROADCAST, "en-US", supportMultipleIds: false);

            new JSEventCallbackExecutor("widget", callbacks, new Printer()).OnSymbolsChanged(symbols);
            // The callback receives a script object, not JSON text, and its fields are read
            // through ActiveSymbols.Keys.
            var sent = (IJavaScriptObject)onSymbols.Calls.Single()[0];
            Assert.Equal(new[] { "O'NEIL" }, (string[])sent.GetValue(ActiveSymbols.Keys.Ticker));
            Assert.Equal("BROADCAST", sent.GetValue(ActiveSymbols.Keys.Source));

            var script = new Script();
            var executor = new JSEventExecutor(script, new EventExecutorOptions(), new NullEventExecutor());
            executor.OnSymbolsChanged(symbols);
            executor.Execute(JSEventNames.OnVisible);
            executor.OnPrint();
            // A refresh prefix and suffix replace the default guarded call, and the JSON is then
            // placed between them unquoted, so empty symbols give "refresh({});".
            var refresh = new JSEventExecutor(script, new EventExecutorOptions { RefreshCmdPrefix = "refresh(", RefreshCmdSuffix = ");" }, new NullEventExecutor());
            refresh.OnSymbolsChanged(new ActiveSymbols());

            // The default call passes the JSON inside single quotes, so the apostrophe in the
            // ticker is written as &#39; to keep the string intact; each event is guarded by a
            // window check, and print falls back to window.print().
            Assert.Equal(new[]
            {
                "if(window.onSymbolsChanged){onSymbolsChanged('{\"ticker\":[\"O&#39;NEIL\"],\"locale\":\"en-US\",\"source\":\"BROADCAST\"}');}",
                "if(window.onVisible){onVisible();}",
                "if(window.onPrint){onPrint();}else{window.print();}",
                "refresh({});",
            }, script.Run);
        }

        [Fact]
        public void LargeIntegersAndUrisConvertToScriptValues()
        {
            // A long outside the int range becomes a double, one that fits becomes an int, and a
            // Uri becomes its string.
            Assert.Equal(1700000000000d, JavaScriptObjectBuilder.FromObjectWithNoSpecialCasing(1700000000000L));
            Assert.Equal(42, JavaScriptObjectBuilder.FromObjectWithNoSpecialCasing(42L));
            Assert.Equal("http://example.com/a", JavaScriptObjectBuilder.FromObjectWithNoSpecialCasing(new Uri("http://example.com/a")));
        }

        /// <summary>
        /// AsyncExecute records its arguments as an object array, keeping null as null; the
        /// synchronous members throw so any other kind of call fails the test.
        /// </summary>
        private class Function : IJavaScriptFunction
        {
            public readonly List<object[]> Calls = new List<object[]>();

            public object Execute(Array arguments) => throw new NotSupportedException();

            public void AsyncExecute(Array arguments) => Calls.Add(arguments == null ? null : arguments.Cast<object>().ToArray());

            public void AsyncExecuteWithReturnValue(Array arguments, object returnValueCallback) => throw new NotSupportedException();
        }

        private class Printer : PrintDelegate
        {
            public int Prints;

            public void Print() => Prints++;
        }

        private class Script : JSExecutor
        {
            /// <summary>
            /// Scripts are kept in the order the executors ran them.
            /// </summary>
            public readonly List<string> Run = new List<string>();

            public void Execute(string javaScript) => Run.Add(javaScript);
        }
    }
}
