/*
 * Runs caller code inside a span and records any exception on that span before rethrowing it
 * unchanged. Scoped variants start an active scope, so code inside the action sees the span as
 * GlobalTracer.ActiveSpan and new spans nest under it. WithoutScope variants start a span that is
 * not made active and end it when the action returns or throws. The ISpan.Execute helpers at the
 * end supply the shared try/catch and never end the span themselves. The obsolete HTTP helpers
 * also inject trace headers into the request and tag the response status.
 */
using System;
using System.Net.Http;
using OpenTracing;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;

namespace BelreVo.OpenTracing
{
    public static class ExecuteWithTrace
    {
        /// <summary>
        /// The span is named "METHOD /path" from the URI and gets the HTTP tags. builderActions can
        /// add tags or a parent before the scope starts. Disposing the scope ends the span, after
        /// any exception has already been logged.
        /// </summary>
        public static void Execute(
            Uri uri, string httpMethod, Action action,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            using (var scope = uri
                .InitSpan(httpMethod)
                .Apply(builderActions)
                .StartActive())
            {
                scope.Span.Execute(action);
            }
        }

        /// <summary>
        /// The span takes the calling method's name, which the compiler supplies through
        /// CallerMemberName.
        /// </summary>
        public static void ExecuteWithScope(this ITracer tracer, Action action, [CallerMemberName] string methodname = "")
        {
            using(var scope = tracer
                .BuildSpan(methodname)
                .StartActive())
            {
                scope.Span.Execute(action);
            }
        }

        public static void ExecuteWithScope(this ISpanBuilder spanBuilder, Action action)
        {
            using (var scope = spanBuilder.StartActive())
            {
                scope.Span.Execute(action);
            }
        }

        /// <summary>
        /// The span is never made active, so ActiveSpan-based helpers inside the action do not see
        /// it. Disposing the wrapper from StartDisposableSpan is what ends it.
        /// </summary>
        public static void ExecuteWithoutScope(this ISpanBuilder spanBuilder, Action action)
        {
            using (var disposableSpan = spanBuilder.StartDisposableSpan())
            {
                disposableSpan.Span.Execute(action);
            }
        }

        /// <summary>
        /// The action receives the span directly, because it cannot be reached through ActiveSpan.
        /// </summary>
        public static void ExecuteWithoutScope(this ISpanBuilder spanBuilder, Action<ISpan> action)
        {
            var span = spanBuilder.Start();
            try
            {
                action(span);
            }
            catch (Exception e)
            {
                span.LogException(e);
                throw;
            }
            finally
            {
                // Runs on both success and failure, so the span is finished once, after any
                // exception has been logged.
                span.Finish();
            }
        }

        [Obsolete("Pass the actual URI. This method will be removed soon.")]
        public static void Execute(string spanName, Action action, Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            using (var scope = spanName
                .InitSpan()
                .Apply(builderActions)
                .StartActive())
            {
                scope.Span.Execute(action);
            }
        }

        /// <summary>
        /// Only logs and rethrows. Ending the span is left to the caller, which is why every
        /// wrapper here holds the scope or span in a using block or a finally.
        /// </summary>
        public static void Execute(this ISpan span, Action action)
        {
            try
            {
                action();
            }
            catch (Exception exception)
            {
                span.LogException(exception);
                throw;
            }
        }

        [Obsolete("Pass the actual URI. This method will be removed soon.")]
        public static HttpResponseMessage Execute(
            HttpRequestMessage request, Func<HttpResponseMessage> action,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            using (var scope = request
                .InitSpan()
                .Apply(builderActions)
                .StartActive())
            {
                // No context is passed, so the active scope's span becomes the parent for the
                // downstream service.
                request.Headers.InjectOpenTracingHeaders();
                var response = scope.Span.Execute(action);
                // Tags the status and, for codes of 400 and above, logs an error through the
                // config's response parser.
                scope.Span.TagHttpResponse(response);
                return response;
            }
        }

        [Obsolete("Pass the actual URI. This method will be removed soon.")]
        public static Task<HttpResponseMessage> SendAsync(
            HttpClient client, HttpRequestMessage request,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            // Passes client.SendAsync as the request handler. ProcessRequestWrapper does the
            // tracing around it.
            return ProcessRequestWrapper(client, request, client.SendAsync, builderActions);
        }

        [Obsolete]
        internal static Task<HttpResponseMessage> ProcessRequestWrapper(
            HttpClient client, HttpRequestMessage request,
            Func<HttpRequestMessage, Task<HttpResponseMessage>> requestHandler, // this is the client.SendAsync method
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            if (client == null)
                throw new ArgumentNullException("client");

            if (request == null)
                throw new ArgumentNullException("request");

            // A request without its own URI falls back to the client's BaseAddress. The flag is
            // false for a missing or relative URI, which tells the continuation to redo the tags.
            bool requestHasAbsUri;
            Uri uri;
            if (request.RequestUri == null)
            {
                uri = client.BaseAddress;
                requestHasAbsUri = false;
            }
            else
            {
                uri = request.RequestUri;
                requestHasAbsUri = request.RequestUri.IsAbsoluteUri;
            }

            // Reached when the request has no URI and the client has no BaseAddress.
            if (uri == null)
                throw new InvalidOperationException("No valid URI");

            // Started with Start instead of StartActive, because the span stays open after this
            // method returns and is finished in the continuation.
            var span = uri
                .InitSpan(request.Method.Method)
                .Apply(builderActions)
                .Start();
            try
            {
                // The context is passed explicitly because this span is not active, so the
                // ActiveSpan fallback would pick a different span.
                request.Headers.InjectOpenTracingHeaders(span.Context);
                var response = requestHandler(request);
                return PostHttpRequestProcessing(response, request, span, requestHasAbsUri);
            }
            catch (Exception exception)
            {
                // Only synchronous failures of the handler land here. The span is finished at once
                // because no continuation will be attached.
                span.LogException(exception);
                span.Finish();
                throw;
            }
        }
        
        [Obsolete]
        internal static Task<HttpResponseMessage> PostHttpRequestProcessing(
            Task<HttpResponseMessage> response, HttpRequestMessage request, ISpan span, bool requestHasAbsUri
        )
        {
            return response.ContinueWith(
                r =>
                {
                    // The continuation owns the span from here on. This using block ends it
                    // whether the task succeeded or faulted.
                    using (new FinishOnDispose(span))
                    {
                        // For a missing or relative URI, the span is renamed and re-tagged from
                        // request.RequestUri as it stands once the send has completed.
                        if (!requestHasAbsUri)
                            span.TagHttpRequest(request);

                        if (r.IsFaulted)
                        {
                            // A single inner exception is unwrapped, so the real cause is logged
                            // and rethrown instead of the AggregateException. When there are
                            // several, the aggregate is kept.
                            var exception = r.Exception.InnerExceptions.Count == 1 ? r.Exception.InnerException : r.Exception;
                            span.LogException(exception);
                            // Rethrows with the original stack trace, which faults the returned
                            // task. The return below is never reached and is only there to satisfy
                            // the compiler.
                            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(exception).Throw();
                            return null;
                        }

                        span.TagHttpResponse(r.Result);
                        return r.Result;
                    }
                });
        }

        [Obsolete]
        public static HttpResponseMessage GetSendAsyncResult(
            HttpClient client, HttpRequestMessage request,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            // Blocks on the task, so a failure surfaces as an AggregateException from Result.
            return SendAsync(client, request, builderActions).Result;
        }

        /// <summary>
        /// Generic form of the Uri Execute: the action's value is returned from inside the scope.
        /// </summary>
        public static T Execute<T>(
            Uri uri, string httpMethod, Func<T> action,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            using (var scope = uri
                .InitSpan(httpMethod)
                .Apply(builderActions)
                .StartActive())
            {
                return scope.Span.Execute(action);
            }
        }

        public static T ExecuteWithScope<T>(this ITracer tracer, Func<T> action, [CallerMemberName] string methodname = "")
        {
            using (var scope = tracer
                .BuildSpan(methodname)
                .StartActive())
            {
                return scope.Span.Execute(action);
            }
        }

        public static T ExecuteWithScope<T>(this ISpanBuilder spanBuilder, Func<T> action)
        {
            using (var scope = spanBuilder.StartActive())
            {
                return scope.Span.Execute(action);
            }
        }

        public static T ExecuteWithoutScope<T>(this ISpanBuilder spanBuilder, Func<T> action)
        {
            using (var disposableSpan = spanBuilder.StartDisposableSpan())
            {
                return disposableSpan.Span.Execute(action);
            }
        }

        /// <summary>
        /// The return value is computed first, then finally finishes the span before the caller
        /// receives the value.
        /// </summary>
        public static T ExecuteWithoutScope<T>(this ISpanBuilder spanBuilder, Func<ISpan, T> action)
        {
            var span = spanBuilder.Start();
            try
            {
                return action(span);
            }
            catch (Exception e)
            {
                span.LogException(e);
                throw;
            }
            finally
            {
                span.Finish();
            }
        }

        [Obsolete("Pass the actual URI. This method will be removed soon.")]
        public static T Execute<T>(string spanName, Func<T> action, Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            using (var scope = spanName
                .InitSpan()
                .Apply(builderActions)
                .StartActive())
            {
                return scope.Span.Execute(action);
            }
        }

        /// <summary>
        /// Same contract as the Action overload: it logs and rethrows, and leaves the span open.
        /// </summary>
        public static T Execute<T>(this ISpan span, Func<T> action)
        {
            try
            {
                return action();
            }
            catch (Exception e)
            {
                span.LogException(e);
                throw;
            }
        }
    }
}
