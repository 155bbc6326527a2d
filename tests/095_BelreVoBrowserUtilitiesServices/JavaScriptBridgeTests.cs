/*
 * Drives WebView2JavaScriptBridge through an IWebView2JSEngineAdapter that records the scripts it
 * is given and runs dispatcher work inline. Each registration adds a document-creation script. A
 * message posted through WebMessageReceived carries a callId, namespace, function and args, and
 * the bridge answers by running a resolve or reject script for that callId.
 * KongServiceTranslator's mapping is checked separately.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace BelreVo.BrowserUtilities.Services.Tests
{
    /// <summary>
    /// The page's calls to the host through the web view: WebView2 does not run here, so the bridge
    /// is driven through its engine adapter, which records the scripts it is asked to run.
    /// </summary>
    public class JavaScriptBridgeTests
    {
        /// <summary>
        /// Mono resolves the bridge's constructors on first use, and fails once on the one that takes
        /// the WPF control (WPF does not run here); later uses resolve.
        /// </summary>
        static JavaScriptBridgeTests()
        {
            try
            {
                // Only FileNotFoundException is swallowed. Any other warm-up failure surfaces as a
                // TypeInitializationException for the test class.
                Warm();
            }
            catch (System.IO.FileNotFoundException)
            {
            }
        }

        private static void Warm()
        {
            new WebView2JavaScriptBridge(new Engine());
        }

        private class Engine : IWebView2JSEngineAdapter
        {
            public readonly List<string> DocumentScripts = new List<string>();
            public readonly List<string> Executed = new List<string>();

            public event EventHandler<WebMessageReceivedEventArgs> WebMessageReceived;

            /// <summary>
            /// The event is raised synchronously, and the tests read Executed right after Post, so
            /// the answer is expected before Post returns.
            /// </summary>
            public void Post(string json) => WebMessageReceived?.Invoke(this, new WebMessageReceivedEventArgs(json));

            /// <summary>
            /// Runs the callback at once on the calling thread and wraps its result in an already
            /// finished operation.
            /// </summary>
            public IDispatcherOperation<TResult> InvokeAsync<TResult>(Func<TResult> callback) => new Done<TResult>(callback());

            public Task AddScriptToExecuteOnDocumentCreatedAsync(string script)
            {
                DocumentScripts.Add(script);
                return Task.FromResult(0);
            }

            public Task<string> ExecuteScriptAsync(string script)
            {
                Executed.Add(script);
                return Task.FromResult("null");
            }

            private class Done<TResult> : IDispatcherOperation<TResult>
            {
                public Done(TResult result) { Result = result; }
                public void Wait() { }
                public TResult Result { get; }
            }
        }

        [Fact]
        public void ThePagesCallsReachTheRegisteredFunctions_AndTheirPromisesSettle()
        {
            var engine = new Engine();
            var bridge = new WebView2JavaScriptBridge(engine);
            string received = null;
            // The async form returns its value through the ref parameter. JSON numbers are
            // converted to long, so args 2 and 3 resolve call 1 with 5.
            bridge.RegisterAsyncFunction("add", "ALVATEC.promise.controller", (Array args, ref object result) => result = Convert.ToInt64(args.GetValue(0)) + Convert.ToInt64(args.GetValue(1)));
            bridge.RegisterFunction("save", "ALVATEC.promise.controller", (args, callback) => { received = (string)args.GetValue(0); callback.OnSuccess(true); });

            Assert.Equal(WebView2JavaScriptBridge.BridgeShim, engine.DocumentScripts[0]);
            // The first document script is the bridge's shim. The one added by registration splits
            // the dotted namespace into its parts and attaches 'add' to the target object.
            Assert.Contains("\"ALVATEC\",\"promise\",\"controller\"", engine.DocumentScripts[1]);
            Assert.Contains("target[\"add\"]", engine.DocumentScripts[1]);

            engine.Post("{\"callId\":1,\"namespace\":\"ALVATEC.promise.controller\",\"function\":\"add\",\"args\":[2,3]}");
            engine.Post("{\"callId\":2,\"namespace\":\"ALVATEC.promise.controller\",\"function\":\"save\",\"args\":[{\"a\":1}]}");
            // No handler is registered for 'missing', so call 3 is rejected with a message naming
            // its full dotted path.
            engine.Post("{\"callId\":3,\"namespace\":\"ALVATEC.promise.controller\",\"function\":\"missing\",\"args\":[]}");

            // The object argument reaches the handler as its JSON text, not as a parsed value.
            Assert.Equal("{\"a\":1}", received);
            Assert.Equal(new[]
            {
                "window.__belrevoBridge.resolve(1, 5)",
                "window.__belrevoBridge.resolve(2, true)",
                "window.__belrevoBridge.reject(3, \"No handler registered for 'ALVATEC.promise.controller.missing'.\")",
            }, engine.Executed);
        }

        private static void Fail(Array args, ref object result)
        {
            throw new InvalidOperationException("no such report");
        }

        [Fact]
        public void AFailingFunctionRejectsItsPromise_AndUnreadableMessagesAreDropped()
        {
            var engine = new Engine();
            var bridge = new WebView2JavaScriptBridge(engine);
            bridge.RegisterAsyncFunction("fail", "ns", Fail);

            // This message has no args, and the exception's message becomes the rejection text for
            // call 9.
            engine.Post("{\"callId\":9,\"namespace\":\"ns\",\"function\":\"fail\"}");
            // Text that is not JSON produces no script at all.
            engine.Post("not json");

            Assert.Equal(new[] { "window.__belrevoBridge.reject(9, \"no such report\")" }, engine.Executed);
        }

        [Fact]
        public void ServicesAreTranslatedToTheAddressesTheBrokerKnows()
        {
            var translator = new KongServiceTranslator();

            Assert.Equal("http://localhost:8085/office-refresh/", translator.UrlFromService("/office-refresh-frontend/"));
            // A name like 'prices:quotes' and an empty name both map to an empty address.
            Assert.Equal("", translator.UrlFromService("prices:quotes"));
            Assert.Equal("", translator.UrlFromService(""));
        }
    }
}
