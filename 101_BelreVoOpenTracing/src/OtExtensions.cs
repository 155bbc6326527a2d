/*
 * Builds, tags, logs and propagates OpenTracing spans through the global tracer in TracerInfo. The
 * HTTP helpers turn a URI or request into a builder named "METHOD /path", tagged with method, kind
 * and URL, plus peer host and port for absolute client URIs. The StartSpan variants apply optional
 * builder callbacks and start an active scope. Active-span helpers read GlobalTracer.ActiveSpan at
 * call time and do nothing when none exists. Header helpers inject a span context in HTTP-header
 * format into dictionaries, NameValueCollections or HttpRequestHeaders.
 */
using OpenTracing;
using OpenTracing.Tag;
using OpenTracing.Propagation;
using System;
using System.Net;
using System.Linq;
using System.Net.Http;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;

namespace BelreVo.OpenTracing
{
    public static class OtExtensions
    {
        /// <summary>
        /// Folds over the dictionary, setting each entry as a string tag and carrying forward the
        /// span that SetTag returns.
        /// </summary>
        public static ISpan AddTags(this ISpan span, IReadOnlyDictionary<string, string> tags)
        {
            return tags.Aggregate(span, (current, kv) => current.SetTag(kv.Key, kv.Value));
        }

        /// <summary>
        /// Builder counterpart, chaining each WithTag result into the next.
        /// </summary>
        public static ISpanBuilder AddTags(this ISpanBuilder spanBuilder, IReadOnlyDictionary<string, string> tags)
        {
            return tags.Aggregate(spanBuilder, (current, kv) => current.WithTag(kv.Key, kv.Value));
        }

        /// <summary>
        /// kvList holds alternating keys and values. The index advances once inside the call and
        /// once in the loop, so ["a","1","b","2","c"] tags a=1 and b=2 and ignores the unpaired
        /// trailing "c". The original spanBuilder is returned, not the WithTag results.
        /// </summary>
        public static ISpanBuilder AddTags(this ISpanBuilder spanBuilder, params string[] kvList)
        {
            for (var idx = 0; idx + 1 < kvList.Length; idx++)
            {
                spanBuilder.WithTag(kvList[idx++], kvList[idx]);
            }

            return spanBuilder;
        }

        /// <summary>
        /// Same pairing rule as the builder overload: an odd final element is ignored.
        /// </summary>
        public static ISpan AddTags(this ISpan span, params string[] kvList)
        {
            for (var idx = 0; idx + 1 < kvList.Length; idx++)
            {
                span.SetTag(kvList[idx++], kvList[idx]);
            }

            return span;
        }

        /// <summary>
        /// Tags whichever span is active at the moment of the call. With no active span it returns
        /// without reading the array.
        /// </summary>
        public static void AddTagsToActiveSpan(params string[] kvList)
        {
            var span = TracerInfo.GlobalTracer.ActiveSpan;
            if (span == null)
                return;

            for (var idx = 0; idx + 1 < kvList.Length; idx++)
            {
                span.SetTag(kvList[idx++], kvList[idx]);
            }
        }

        /// <summary>
        /// The extended value comes first and the key second, as in
        /// "42".AddTagToActiveSpan("order.id"). The null-conditional call makes it a no-op when no
        /// span is active.
        /// </summary>
        public static void AddTagToActiveSpan(this string value, string key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        /// <summary>
        /// The typed-tag overloads behave the same way. The tag object supplies the key, and its
        /// type limits which value type fits.
        /// </summary>
        public static void AddTagToActiveSpan(this string value, StringTag key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this string value, IntOrStringTag key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this int value, string key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this int value, IntTag key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this bool value, string key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this bool value, BooleanTag key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        public static void AddTagToActiveSpan(this double value, string key)
        {
            TracerInfo.GlobalTracer.ActiveSpan?.SetTag(key, value);
        }

        /// <summary>
        /// A null callback returns the builder unchanged, so callers can leave builderActions out.
        /// </summary>
        internal static ISpanBuilder Apply(this ISpanBuilder builder, Func<ISpanBuilder, ISpanBuilder> builderActions)
        {
            return builderActions != null
                ? builderActions(builder)
                : builder;
        }

        /// <summary>
        /// Returns an unstarted builder on the global tracer. Nothing is recorded until Start or
        /// StartActive is called.
        /// </summary>
        public static ISpanBuilder InitSpan(this string spanName)
        {
            return TracerInfo.GlobalTracer.BuildSpan(spanName);
        }

        /// <summary>
        /// The returned scope is active and must be disposed by the caller to leave it.
        /// </summary>
        public static IScope StartSpan(this string spanName, Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return spanName
                .InitSpan()
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// Used only to resolve relative URIs so their LocalPath can be read.
        /// </summary>
        private static readonly Uri LocalPathBaseUri = new Uri("http://localhost");

        public static string GenerateSpanName(this Uri uri, string httpType)
        {
            if (!uri.IsAbsoluteUri)
                uri = new Uri(LocalPathBaseUri, uri);

            var urlOrPath = OpenTracingSetup.Config.SanitizeUrl
                ? OpenTracingSetup.Config.UrlSanitizer(uri.LocalPath)
                : uri.LocalPath;
            return httpType.ToUpper() + " " + urlOrPath;
        }

        [Obsolete("Specify tag names through WithTag instead of using StartSpan/InitSpan.")]
        public static IScope StartSpan(this Uri uri, string httpType, SpanKind kind = SpanKind.Client,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return uri
                .InitSpan(httpType, kind)
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// Names the span with GenerateSpanName, then adds the HTTP tags through the four-argument
        /// InitSpan.
        /// </summary>
        public static ISpanBuilder InitSpan(this Uri uri, string httpType, SpanKind kind = SpanKind.Client)
        {
            return uri.GenerateSpanName(httpType)
                .InitSpan(uri, httpType, kind);
        }

        [Obsolete("Specify tag names through WithTag instead of using StartSpan/InitSpan.")]
        public static IScope StartSpan(this string spanName, Uri uri, string httpType, SpanKind kind = SpanKind.Client,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return spanName
                .InitSpan(uri, httpType, kind)
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// Tags the method upper-cased, the kind as "client" or "server", and the URL as it was
        /// written. Any kind other than Client counts as server. Peer host and port are added only
        /// for client spans with an absolute URI, since a relative one has no host.
        /// </summary>
        public static ISpanBuilder InitSpan(this string spanName, Uri uri, string httpType, SpanKind kind)
        {
            var builder = spanName.InitSpan()
                .WithTag(Tags.HttpMethod, httpType.ToUpper())
                .WithTag(Tags.SpanKind, kind == SpanKind.Client ? "client" : "server")
                .WithTag(Tags.HttpUrl, uri.OriginalString);

            if (kind == SpanKind.Client && uri.IsAbsoluteUri)
            {
                builder = builder.WithTag(Tags.PeerHostname, uri.Host)
                    .WithTag(Tags.PeerPort, uri.Port);
            }
            return builder;
        }

        /// <summary>
        /// Maps each key to headers[k]. For a key with several values, that indexer returns them
        /// joined with commas.
        /// </summary>
        public static IDictionary<string, string> ToDictionary(this NameValueCollection headers)
        {
            return headers.AllKeys.ToDictionary(k => k, k => headers[k]);
        }

        [Obsolete("Specify tag names through WithTag instead of using StartSpan/InitSpan.")]
        public static IScope StartSpan(this Uri uri, HttpMethod method, SpanKind kind = SpanKind.Client,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return uri
                .InitSpan(method.Method, kind)
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// Takes the verb string from HttpMethod and otherwise matches the string overload.
        /// </summary>
        public static ISpanBuilder InitSpan(this Uri uri, HttpMethod method, SpanKind kind = SpanKind.Client)
        {
            return uri.InitSpan(method.Method, kind);
        }

        [Obsolete("Specify tag names through WithTag instead of using StartSpan/InitSpan.")]
        public static IScope StartSpan(this HttpRequestMessage request, Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return request
                .InitSpan()
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// With a RequestUri, this defers to the URI overload. Without one, the span is named after
        /// the bare method and gets only method and kind tags, with no URL or peer tags.
        /// </summary>
        public static ISpanBuilder InitSpan(this HttpRequestMessage request, SpanKind kind = SpanKind.Client)
        {
            if (request.RequestUri != null)
                return request.RequestUri.InitSpan(request.Method.Method, kind);

            // Be resilient, throw the relevant tags on the span.
            return (request.Method.Method ?? "")
                .InitSpan()
                .WithTag(Tags.HttpMethod, request.Method.ToString())
                .WithTag(Tags.SpanKind, kind == SpanKind.Client ? "client" : "server");
        }

        [Obsolete("Specify tag names through WithTag instead of using StartSpan/InitSpan.")]
        public static IScope StartChildSpan(this ISpanContext parentContext, string opName,
            Func<ISpanBuilder, ISpanBuilder> builderActions = null)
        {
            return parentContext
                .InitChildSpan(opName)
                .Apply(builderActions)
                .StartActive();
        }

        /// <summary>
        /// The parent is set explicitly with AsChildOf instead of being taken from the active span.
        /// </summary>
        public static ISpanBuilder InitChildSpan(this ISpanContext parentContext, string opName)
        {
            return opName.InitSpan()
                .AsChildOf(parentContext);
        }

        /// <summary>
        /// A null context makes the span a root by ignoring the active span, so it does not nest
        /// under whatever happens to be active.
        /// </summary>
        public static ISpanBuilder WithParent(this ISpanBuilder builder, ISpanContext parentContext)
        {
            return parentContext != null
                ? builder.AsChildOf(parentContext)
                : builder.IgnoreActiveSpan();
        }

        /// <summary>
        /// Casts the enum to its numeric value and shares the int overload's tagging.
        /// </summary>
        public static ISpan TagHttpStatus(this ISpan span, HttpStatusCode code)
        {
            return span.TagHttpStatus((int) code);
        }

        /// <summary>
        /// Sets the numeric status and a class tag by integer division. For example, 404/100 = 4
        /// gives "4xx", and 503 gives "5xx".
        /// </summary>
        public static ISpan TagHttpStatus(this ISpan span, int code)
        {
            Tags.HttpStatus.Set(span, code);
            FdsTags.HttpStatusClass.Set(span, $"{code/100}xx");
            return span;
        }

        /// <summary>
        /// Logs the whole current stack as one event, including the frames of this helper.
        /// </summary>
        public static ISpan LogStackTrace(this ISpan span)
        {
            return span.Log(Environment.StackTrace);
        }

        /// <summary>
        /// Returns null when no span is active, otherwise the span that received the log entry.
        /// </summary>
        public static ISpan LogToActiveScope(this string message)
        {
            return TracerInfo.GlobalTracer.ActiveSpan?.Log(message);
        }

        [Obsolete("Use TagHttpResponse(ISpan, HttpResponseMessage, Action<ISpan, HttpResponseMessage>, bool) instead")]
        public static ISpan TagHttpResponse(this ISpan span, HttpResponseMessage response, bool logStackTrace = true)
        {
            // Uses the parser from OpenTracingSetup.Config, so configuration decides what extra
            // tags a response gets.
            return span.ParseHttpResponse(response, OpenTracingSetup.Config.ParseHttpResponseMessage, logStackTrace);
        }

        /// <summary>
        /// Status codes of 400 and above log the reason phrase as an error and, unless turned off,
        /// the current stack trace. Every response then gets the status tags. The optional parser
        /// runs last, so it can add to or overwrite them.
        /// </summary>
        public static ISpan ParseHttpResponse(this ISpan span, HttpResponseMessage response,
            Action<ISpan, HttpResponseMessage> responseParser = null,
            bool logStackTraceOnError = true)
        {
            var code = (int) response.StatusCode;
            if (code >= 400)
            {
                span.LogError(response.ReasonPhrase);
                if (logStackTraceOnError)
                {
                    span.LogStackTrace();
                }
            }
            span.TagHttpStatus(code);
            responseParser?.Invoke(span, response);
            return span;
        }

        /// <summary>
        /// Applies InitSpan's tags to a span that already exists. When updateSpanName is true, it
        /// also renames the span to the "METHOD /path" form.
        /// </summary>
        public static ISpan TagUri(this ISpan span, Uri uri, string httpMethod, SpanKind kind = SpanKind.Client,
            bool updateSpanName = true)
        {
            if (updateSpanName)
            {
                span.SetOperationName(uri.GenerateSpanName(httpMethod));
            }

            span.SetTag(Tags.HttpMethod, httpMethod.ToUpper())
                .SetTag(Tags.SpanKind, kind == SpanKind.Client ? "client" : "server")
                .SetTag(Tags.HttpUrl, uri.OriginalString);

            if (kind == SpanKind.Client && uri.IsAbsoluteUri)
            {
                span = span.SetTag(Tags.PeerHostname, uri.Host).SetTag(Tags.PeerPort, uri.Port);
            }

            return span;
        }

        /// <summary>
        /// Reads both the URI and the verb from the request, so request.RequestUri must be set when
        /// this is called.
        /// </summary>
        public static ISpan TagHttpRequest(this ISpan span, HttpRequestMessage request, SpanKind kind = SpanKind.Client,
            bool updateSpanName = true)
        {
            return span.TagUri(request.RequestUri, request.Method.Method, kind, updateSpanName);
        }

        /// <summary>
        /// The compiler fills callerName with the calling member's name, unless the caller passes
        /// one.
        /// </summary>
        public static ISpan TagCaller(this ISpan span, [CallerMemberName] string callerName = "")
        {
            return span.SetTag("caller.name", callerName);
        }

        public static ISpanBuilder WithCallerTag(this ISpanBuilder spanBuilder, [CallerMemberName] string callerName = "")
        {
            return spanBuilder.WithTag("caller.name", callerName);
        }

        [Obsolete("CallerFile and CallerLine are high cardinality data. Use TagCallerFileAndLine instead.")]
        public static ISpan TagCallerLine(
            this ISpan span,
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            // Joins file and line into one value such as "C:\src\Foo.cs:42".
            return span.SetTag("caller.location", $"{callerFile}:{callerLine}");
        }

        [Obsolete("CallerFile and CallerLine are high cardinality data. Use WithCallerFileAndLineTag instead.")]
        public static ISpanBuilder WithCallerLineTag(this ISpanBuilder spanBuilder,
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return spanBuilder.WithTag("caller.location", $"{callerFile}:{callerLine}");
        }

        [Obsolete("CallerFile and CallerLine are high cardinality data. Use TagCallerInfo2 instead.")]
        public static ISpan TagCallerInfo(
            this ISpan span,
            [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return span.TagCaller(callerName).TagCallerLine(callerFile, callerLine);
        }

        [Obsolete("CallerFile and CallerLine are high cardinality data. Use WithCallerInfoTags2 instead.")]
        public static ISpanBuilder WithCallerInfoTags(
            this ISpanBuilder spanBuilder,
            [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return spanBuilder.WithCallerTag(callerName).WithCallerLineTag(callerFile, callerLine);
        }

        /// <summary>
        /// Forwards unchanged to WithCallerInfoTags.
        /// </summary>
        [Obsolete("Typo is corrected. Use WithCallerInfoTags instead of this function.")]
        public static ISpanBuilder WIthCallerInfoTags(
            this ISpanBuilder spanBuilder,
            [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return spanBuilder.WithCallerInfoTags(callerName, callerFile, callerLine);
        }

        /// <summary>
        /// Records caller details as fields of one log event instead of tags, so each call adds a
        /// separate timestamped entry.
        /// </summary>
        public static ISpan LogCallerInfo(this ISpan span, [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "", [CallerLineNumber] int callerLine = 0)
        {
            return span.Log(new[]
            {
                new KeyValuePair<string, object>("caller.name", callerName),
                new KeyValuePair<string, object>("caller.file", callerFile),
                new KeyValuePair<string, object>("caller.line", callerLine)
            });
        }
        
        /// <summary>
        /// Same as LogCallerInfo without the member name, and the file is logged unsanitized.
        /// </summary>
        public static ISpan LogCallerLine(this ISpan span, [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return span.Log(new[]
            {
                new KeyValuePair<string, object>("caller.file", callerFile),
                new KeyValuePair<string, object>("caller.line", callerLine)
            });
        }


        /// <summary>
        /// Returns null, not an empty dictionary, when no span is active.
        /// </summary>
        public static Dictionary<string, string> GenerateOpenTracingHeaders()
        {
            var activeSpan = TracerInfo.GlobalTracer.ActiveSpan;
            return activeSpan == null ? null : activeSpan.Context.GenerateOpenTracingHeaders();
        }

        /// <summary>
        /// Fills a new dictionary. A null context yields an empty one, because
        /// PopulateWithOpenTracingHeaders skips injection for it.
        /// </summary>
        public static Dictionary<string, string> GenerateOpenTracingHeaders(this ISpanContext context)
        {
            var headers = new Dictionary<string, string>();
            context.PopulateWithOpenTracingHeaders(headers);
            return headers;
        }

        /// <summary>
        /// Does nothing without an active span. Otherwise it writes into the caller's dictionary in
        /// place.
        /// </summary>
        public static void PopulateWithOpenTracingHeaders(this Dictionary<string, string> headers)
        {
            var activeSpan = TracerInfo.GlobalTracer.ActiveSpan;
            if (activeSpan == null)
                return;
            
            activeSpan.Context.PopulateWithOpenTracingHeaders(headers);
        }

        /// <summary>
        /// Injects in HTTP-header format through the global tracer, so the header names written
        /// depend on that tracer. Returns the context for chaining.
        /// </summary>
        public static ISpanContext PopulateWithOpenTracingHeaders(this ISpanContext context, Dictionary<string, string> headers)
        {
            if (context != null)
            {
                TracerInfo.GlobalTracer.Inject(context, BuiltinFormats.HttpHeaders, new TextMapInjectAdapter(headers));
            }
            return context;
        }

        public static NameValueCollection InjectOpenTracingHeaders(this NameValueCollection headers, ISpanContext context = null)
        {
            // Falls back to the active span's context. With neither, the extension runs on null
            // and yields an empty dictionary, leaving headers untouched. Existing keys with the
            // same name are overwritten.
            foreach (var kvp in (context ?? TracerInfo.GlobalTracer.ActiveSpan?.Context).GenerateOpenTracingHeaders())
            {
                headers[kvp.Key] = kvp.Value;
            }

            return headers;
        }

        public static HttpRequestHeaders InjectOpenTracingHeaders(this HttpRequestHeaders headers, ISpanContext context = null)
        {
            foreach (var kvp in (context ?? TracerInfo.GlobalTracer.ActiveSpan?.Context).GenerateOpenTracingHeaders())
            {
                // HttpRequestHeaders.Add appends to any existing values, so removing first keeps
                // only one value per trace header.
                headers.Remove(kvp.Key);
                headers.Add(kvp.Key, kvp.Value);
            }

            return headers;
        }

        /// <summary>
        /// Starts the span without activating it. ExecuteWithoutScope disposes the returned wrapper
        /// through a using block.
        /// </summary>
        public static FinishOnDispose StartDisposableSpan(this ISpanBuilder builder)
        {
            return new FinishOnDispose(builder.Start());
        }
    }
}
