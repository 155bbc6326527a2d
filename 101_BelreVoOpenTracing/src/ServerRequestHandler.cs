/*
 * Opens a server-side span for an incoming web request and keeps it active for as long as the
 * handler lives. The span is named from the URL and HTTP method unless a name is given, and it is
 * tagged from the request headers. Its parent is either the context passed in or one the global
 * tracer extracts from the request headers.
 */
using System;
using System.Web;
using OpenTracing;
using OpenTracing.Propagation;

namespace BelreVo.OpenTracing
{
    public sealed class ServerRequestHandler : IDisposable
    {
        private bool _isDisposed = false;
        public IScope Scope { get; }
        public string OperationName { get; }

        /// <summary>
        /// Static and replaceable; set it to null to start server spans without header tags.
        /// </summary>
        public static Func<ISpanBuilder, HttpContext, ISpanBuilder> HeadersProcesser = (span, context) =>
            HeadersTagHandler.Instance.TagHeaders(span, context.Request.Headers);

        public static Func<ISpanBuilder, HttpContext, ISpanBuilder> LimaTokenTagger = (span, context) =>
            HeadersTagHandler.Instance.TagHeaders(span, context.Request.Headers);

        /// <summary>
        /// Uses the current web request's context, so these overloads need a request in progress.
        /// </summary>
        public ServerRequestHandler(ISpanContext parentContext)
            : this(HttpContext.Current, parentContext: parentContext) {}

        public ServerRequestHandler(string opName = null, ISpanContext parentContext = null)
            : this(HttpContext.Current, opName, parentContext) { }

        public ServerRequestHandler(HttpContext context, string opName = null, ISpanContext parentContext = null)
        {
            var url = context.Request.Url;
            var httpMethod = context.Request.HttpMethod;

            OperationName = opName ?? OtExtensions.GenerateSpanName(url, httpMethod);
            parentContext = parentContext ?? ExtractParentContext(context);

            var spanBuilder = OtExtensions.InitSpan(OperationName, url, httpMethod, SpanKind.Server);

            if(HeadersProcesser != null)
                spanBuilder = HeadersProcesser(spanBuilder, context);

            // StartActive makes the span current for this flow; disposing the scope ends it.
            Scope = spanBuilder.AsChildOf(parentContext).StartActive();
        }

        public static ISpanContext ExtractParentContext(HttpContext context)
        {
            var headers = context.Request.Headers;
            var tracer = TracerInfo.GlobalTracer;

            // extract context from headers and start server span
            return tracer.Extract(
                BuiltinFormats.HttpHeaders,
                new TextMapExtractAdapter(headers.ToDictionary()));
        }

        public void Dispose()
        {
            // The flag makes repeated Dispose calls harmless, so the scope is disposed at most
            // once.
            if(_isDisposed)
                return;

            _isDisposed = true;

            Scope.Dispose();
        }
    }
}
