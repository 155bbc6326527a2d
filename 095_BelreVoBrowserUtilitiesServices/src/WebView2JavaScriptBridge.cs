/*
 * Exposes host-side handlers to page JavaScript as promise-returning functions on window. At
 * construction the bridge injects a script that keeps a table of pending promises keyed by call
 * id. Each registration stores a handler under "namespace.function" and injects a stub that
 * forwards calls through that script as a web message. OnWebMessageReceived parses the message,
 * converts its arguments, runs the matching handler and settles the promise by running resolve or
 * reject script on the control's Dispatcher. The adapter types wrap the WPF WebView2 control and
 * its dispatcher behind interfaces, so the bridge itself only works through
 * IWebView2JSEngineAdapter.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Threading;
using BelreVo.BrowserUtilities.Services;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using Microsoft.Web.WebView2.Wpf;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.BrowserUtilities.Services
{
    /// <summary>
    /// Carries only the raw JSON of a posted web message, so consumers of the adapter never handle
    /// WebView2 core event args.
    /// </summary>
    public class WebMessageReceivedEventArgs : EventArgs
    {
        public string WebMessageAsJson { get; }

        public WebMessageReceivedEventArgs(string webMessageAsJson)
        {
            WebMessageAsJson = webMessageAsJson;
        }
    }

    /// <summary>
    /// Narrows a dispatcher operation to waiting and reading its result, which is all that callers
    /// of the adapter's InvokeAsync are given.
    /// </summary>
    public interface IDispatcherOperation<TResult>
    {
        void Wait();
        TResult Result { get; }
    }

    /// <summary>
    /// Forwards Wait and Result to the wrapped WPF DispatcherOperation unchanged.
    /// </summary>
    internal class DispatcherOperationAdapter<TResult> : IDispatcherOperation<TResult>
    {
        private readonly DispatcherOperation<TResult> _operation;

        public DispatcherOperationAdapter(DispatcherOperation<TResult> operation)
        {
            _operation = operation;
        }

        public void Wait() => _operation.Wait();
        public TResult Result => _operation.Result;
    }

    /// <summary>
    /// The part of a WebView2 control that the bridge uses: receiving posted messages, running code
    /// on the dispatcher, and injecting or executing script.
    /// </summary>
    public interface IWebView2JSEngineAdapter
    {
        event EventHandler<WebMessageReceivedEventArgs> WebMessageReceived;
        IDispatcherOperation<TResult> InvokeAsync<TResult>(Func<TResult> callback);
        Task AddScriptToExecuteOnDocumentCreatedAsync(string script);
        Task<string> ExecuteScriptAsync(string script);
    }

    public class WebView2JSEngineAdapter : IWebView2JSEngineAdapter
    {
        private readonly WebView2 _control;
        /// <summary>
        /// Maps each subscriber's handler to the wrapper actually attached to the control, because
        /// removing a handler needs the same delegate instance that was added.
        /// </summary>
        private readonly Dictionary<EventHandler<WebMessageReceivedEventArgs>, EventHandler<Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs>> _webMessageHandlers = new Dictionary<EventHandler<WebMessageReceivedEventArgs>, EventHandler<Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs>>();

        public WebView2JSEngineAdapter(WebView2 control)
        {
            _control = control;
        }

        public event EventHandler<WebMessageReceivedEventArgs> WebMessageReceived
        {
            add
            {
                // The wrapper converts the core event args to WebMessageReceivedEventArgs and
                // passes the control's sender through.
                EventHandler<Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs> handler = (sender, e) =>
                {
                    value.Invoke(sender, new WebMessageReceivedEventArgs(e.WebMessageAsJson));
                };
                _webMessageHandlers[value] = handler;
                _control.WebMessageReceived += handler;
            }
            remove
            {
                if (_webMessageHandlers.TryGetValue(value, out var handler))
                {
                    _control.WebMessageReceived -= handler;
                    _webMessageHandlers.Remove(value);
                }
            }
        }

        /// <summary>
        /// Queues the callback on the control's Dispatcher and returns at once; callers that need
        /// the value use Wait and then Result.
        /// </summary>
        public IDispatcherOperation<TResult> InvokeAsync<TResult>(Func<TResult> callback)
        {
            return new DispatcherOperationAdapter<TResult>(_control.Dispatcher.InvokeAsync(callback));
        }

        /// <summary>
        /// Both script methods dereference CoreWebView2, so the control's core must already be
        /// created; scripts added here apply to documents created afterwards.
        /// </summary>
        public Task AddScriptToExecuteOnDocumentCreatedAsync(string script)
        {
            return _control.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(script);
        }

        public Task<string> ExecuteScriptAsync(string script)
        {
            return _control.CoreWebView2.ExecuteScriptAsync(script);
        }
    }

    /// <summary>
    /// A non-trivial bridge which injects window.JavaScriptAPI methods into pages loaded by a WebView.
    /// 
    /// Uses AddScriptToExecuteOnDocumentCreatedAsync to set up a small pending Promise/callback table on the JS side, and 
    /// the WebMessageReceived event to route calls back to registered BelreVo handlers (up-calls).  
    /// BelreVo calls back into window.__belrevoBridge via ExecuteScriptAsync to do the resolution.
    /// </summary>
    public class WebView2JavaScriptBridge
    {
        /// <summary>
        /// Every injected script, message subscription and result dispatch goes through this
        /// adapter.
        /// </summary>
        private readonly IWebView2JSEngineAdapter _webView;

        /// <summary>
        /// Injected once per document (i.e. before any js has loaded) as a UserScript which allows window.__belrevoBridge 
        /// to become available before any other javascript runs.
        /// </summary>
        internal const string BridgeShim =
          @"window.__belrevoBridge = {
          _pending: {},
          _callId: 0,
          call: function(ns, fn, args) {
            return new Promise(function(resolve, reject) {
              var id = ++window.__belrevoBridge._callId;
              window.__belrevoBridge._pending[id] = { resolve: resolve, reject: reject };
              window.chrome.webview.postMessage({
                callId: id, namespace: ns, function: fn, args: args
              });
            });
          },
          resolve: function(callId, result) {
            var p = window.__belrevoBridge._pending[callId];
            if (p) { delete window.__belrevoBridge._pending[callId]; p.resolve(result); }
          },
          reject: function(callId, error) {
            var p = window.__belrevoBridge._pending[callId];
            if (p) { delete window.__belrevoBridge._pending[callId]; p.reject(error); }
          }
        };";

        /// <summary>
        /// Constructs a WebView2JavaScriptBridge which will make available [namespace].[function] functions that 
        /// are registered on page load.
        /// </summary>
        public WebView2JavaScriptBridge(WebView2 webView) : this(new WebView2JSEngineAdapter(webView))
        {
        }

        /// <summary>
        /// Handlers that settle the call themselves through an IReturnValueCallback, keyed by
        /// "namespace.function". This map is checked before _asyncFunctions, so a name registered
        /// in both is handled here.
        /// </summary>
        private readonly Dictionary<string, JSAPIResultFunction> _resultFunctions = new Dictionary<string, JSAPIResultFunction>();
        /// <summary>
        /// Handlers that fill in a result through a ref parameter; the bridge resolves the promise
        /// with that value as soon as the handler returns.
        /// </summary>
        private readonly Dictionary<string, JSAPIFunction> _asyncFunctions = new Dictionary<string, JSAPIFunction>();

        internal WebView2JavaScriptBridge(IWebView2JSEngineAdapter webView)
        {
            if (webView == null) throw new ArgumentNullException(nameof(webView));

            _webView = webView;
            _webView.WebMessageReceived += OnWebMessageReceived;
            // The shim is registered before any function stubs, so window.__belrevoBridge exists
            // when the stubs run. The returned task is not awaited, so a registration failure is
            // not seen here. Like all document-created scripts, it only takes effect from the next
            // document onward.
            _webView.AddScriptToExecuteOnDocumentCreatedAsync(BridgeShim);
        }

        /// <summary>
        /// Registering a name again replaces its handler and injects another stub that reassigns
        /// the same window function. For example, functionName "get" with namespaceName "app.data"
        /// makes window.app.data.get available from the next document on.
        /// </summary>
        public void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            var fullName = namespaceName + "." + functionName;
            _resultFunctions[fullName] = function;
            _webView.AddScriptToExecuteOnDocumentCreatedAsync(MakeFunctionStub(namespaceName, functionName));
        }

        /// <summary>
        /// Uses the same naming and stub injection as RegisterFunction, but is stored in the map
        /// consulted second, so it is ignored when the same full name also has a result function.
        /// </summary>
        public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            var fullName = namespaceName + "." + functionName;
            _asyncFunctions[fullName] = function;
            _webView.AddScriptToExecuteOnDocumentCreatedAsync(MakeFunctionStub(namespaceName, functionName));
        }

        /// <summary>
        /// Represents the shape that the JavaScript bridge sends for each up-call.
        /// </summary>
        private class BridgeMessage
        {
            /// <summary>
            /// The property names match the object the shim posts through
            /// window.chrome.webview.postMessage.
            /// </summary>
            [JsonProperty("callId")] public int CallId { get; set; }
            [JsonProperty("namespace")] public string Namespace { get; set; }
            [JsonProperty("function")] public string Function { get; set; }
            [JsonProperty("args")] public JToken[] Args { get; set; }
        }

        private static readonly JsonSerializerSettings MessageSettings = new JsonSerializerSettings
        {
            // ISO 8601 stays a string (instead of being parsed into a DateTime with unknown timezone)
            DateParseHandling = DateParseHandling.None
        };

        private void OnWebMessageReceived(object sender, WebMessageReceivedEventArgs e)
        {
            // Declared outside the try so the catch can still reject the call once its id is
            // known. If parsing itself fails, no call id exists and nothing is sent back.
            BridgeMessage? msg = null;
            try
            {
                msg = JsonConvert.DeserializeObject<BridgeMessage>(e.WebMessageAsJson, MessageSettings);
                // A message whose JSON is the literal null deserializes to null and is dropped
                // without a reply.
                if (msg == null) return;

                Log.Debug("WebView2JavaScriptBridge.OnWebMessageReceived : " + e.WebMessageAsJson);

                // Rebuilds the same key used at registration, so namespace "app.data" with
                // function "get" looks up "app.data.get".
                string fullName = msg.Namespace + "." + msg.Function;
                object?[] args = ConvertArgs(msg.Args);

                if (_resultFunctions.TryGetValue(fullName, out var resultFunc))
                {
                    // ReturnValueCallback resolve/reject back into JS via ExecuteScriptAsync
                    resultFunc(args, new ReturnValueCallback(_webView, msg.CallId));
                }
                else if (_asyncFunctions.TryGetValue(fullName, out var asyncFunc))
                {
                    // All of our function signatures are fully synchronous even though they eventually get wrapped with a Promise
                    // but we can support the asynchronous API for future use
                    object? result = null;
                    // The handler runs synchronously on the thread raising the event and leaves
                    // its answer in result, which stays null if the handler sets nothing.
                    asyncFunc(args, ref result);
                    Resolve(msg.CallId, result);
                }
                else
                {
                    // An unknown name still settles the promise, as a rejection, so the page is
                    // not left waiting on it.
                    Log.Error("WebView2JavaScriptBridge: no handler registered for '" + fullName + "'.");
                    Reject(msg.CallId, "No handler registered for '" + fullName + "'.");
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
                // Exceptions from argument conversion or from a handler reject the pending promise
                // with the exception message.
                if (msg != null) Reject(msg.CallId, ex.Message);
            }
        }

        private void Resolve(int callId, object? result)
        {
            string resultJson = JsonConvert.SerializeObject(result);
            // The result is serialized to JSON, so it is embedded as a JS literal rather than raw
            // text. For example, callId 7 with the result "a" produces
            // window.__belrevoBridge.resolve(7, "a").
            string script = $"window.__belrevoBridge.resolve({callId}, {resultJson})";
            // The script is run through the Dispatcher rather than called directly, so the core is
            // used on the control's thread. Any fault in the script task is logged by the
            // continuation instead of being observed here.
            _webView.InvokeAsync(() =>
                _webView.ExecuteScriptAsync(script).ContinueWith(LogScriptExecutionFault, TaskContinuationOptions.ExecuteSynchronously));
        }
        
        /// <summary>
        /// The message is JSON-encoded, so quotes in it cannot end the string early; callId 3 with
        /// error "bad" gives window.__belrevoBridge.reject(3, "bad").
        /// </summary>
        private void Reject(int callId, string error)
        {
            string errorJson = JsonConvert.SerializeObject(error);
            string script = $"window.__belrevoBridge.reject({callId}, {errorJson})";
            _webView.InvokeAsync(() =>
                _webView.ExecuteScriptAsync(script).ContinueWith(LogScriptExecutionFault, TaskContinuationOptions.ExecuteSynchronously));
        }

        /// <summary>
        /// Turns JSON arguments into plain values for handlers: missing, null and undefined become
        /// null, objects and arrays become compact JSON text, and scalars become their JValue
        /// value. For example, [5, "x", {"a":1}, null] becomes 5 as a long, "x", the string
        /// {"a":1}, and null. ISO dates stay strings because of MessageSettings.
        /// </summary>
        private static object?[] ConvertArgs(JToken[]? args)
        {
            // A message without args yields an empty array rather than null.
            if (args == null) return new object?[0];
            var converted = new object?[args.Length];
            for (int i = 0; i < args.Length; i++)
            {
                var t = args[i];
                converted[i] = t?.Type switch
                {
                    null or JTokenType.Null or JTokenType.Undefined => null,

                    JTokenType.Object or JTokenType.Array =>
                        t.ToString(Formatting.None),

                    _ => ((JValue)t).Value
                };
            }
            return converted;
        }

        /// <summary>
        /// Serves as the continuation of every script execution; tasks that completed normally or
        /// were cancelled are not logged.
        /// </summary>
        private static void LogScriptExecutionFault(Task task)
        {
            if (task.IsFaulted)
                Log.Error(task.Exception?.Message, task.Exception);
        }

        /// <summary>
        /// Builds a script that creates the namespace path on window and assigns a function that
        /// forwards its arguments to window.__belrevoBridge.call.
        /// </summary>
        internal static string MakeFunctionStub(string ns, string fn)
        {
            // Each dot-separated part becomes one object level, creating missing levels and
            // reusing existing ones; a null namespace is split as an empty string.
            var segments = JsonConvert.SerializeObject((ns ?? string.Empty).Split('.'));
            // Names are embedded as JSON string literals, so ns "app.data" and fn "get" produce
            // ["app","data"], "app.data" and "get" in the script.
            var nsLit = JsonConvert.SerializeObject(ns);
            var fnLit = JsonConvert.SerializeObject(fn);

            // The stub runs once per document before the page's own scripts. Array.from(arguments)
            // passes every call argument, whatever their count.
            return
              "(function() {" +
              "  var segments = " + segments + ";" +
              "  var target = window;" +
              "  for (var i = 0; i < segments.length; i++) {" +
              "    target[segments[i]] = target[segments[i]] || {};" +
              "    target = target[segments[i]];" +
              "  }" +
              "  target[" + fnLit + "] = function() {" +
              "    return window.__belrevoBridge.call(" + nsLit + ", " + fnLit + ", Array.from(arguments));" +
              "  };" +
              "})();";
        }

        /// <summary>
        /// Handed to result functions so they can settle their call later, possibly after they
        /// return; it holds only the adapter and the call id.
        /// </summary>
        private class ReturnValueCallback : IReturnValueCallback
        {
            private readonly IWebView2JSEngineAdapter _webView;
            private readonly int _callId;

            public ReturnValueCallback(IWebView2JSEngineAdapter webView, int callId)
            {
                _webView = webView;
                _callId = callId;
            }

            /// <summary>
            /// Mirrors Resolve: the result is serialized to JSON and resolved through the
            /// Dispatcher.
            /// </summary>
            public void OnSuccess(object? result)
            {
                string json = JsonConvert.SerializeObject(result);
                string script = $"window.__belrevoBridge.resolve({_callId}, {json})";
                _webView.InvokeAsync(() => _webView.ExecuteScriptAsync(script).ContinueWith(LogScriptExecutionFault, TaskContinuationOptions.ExecuteSynchronously));
            }

            public void OnError(string errorJson)
            {
                // The error text is serialized as a JSON string, so even JSON passed here reaches
                // JavaScript as a string, not a parsed object; {"code":1} rejects with the text
                // {"code":1}.
                string script = $"window.__belrevoBridge.reject({_callId}, {JsonConvert.SerializeObject(errorJson)})";
                _webView.InvokeAsync(() => _webView.ExecuteScriptAsync(script).ContinueWith(LogScriptExecutionFault, TaskContinuationOptions.ExecuteSynchronously));
            }
        }
    }
}
