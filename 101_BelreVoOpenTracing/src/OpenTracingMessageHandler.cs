using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using LightStep;
using OpenTracing;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// HttpClient pipeline stage that wraps each outgoing call in a client span and passes the
    /// trace context in the headers.
    /// </summary>
    public class OpenTracingMessageHandler : DelegatingHandler
    {
        public OpenTracingMessageHandlerConfig Config { get; }

        private IScope GenerateSpan(HttpRequestMessage request)
        {
            // The span is built before the request parser runs, so the parser can only add tags to
            // the builder.
            var spanBuilder = request.InitSpan(SpanKind.Client);

            // Set Tags by handling http request
            Config.ParseHttpRequestMessage?.Invoke(spanBuilder, request);

            return spanBuilder.StartActive();
        }

        /// <summary>
        /// Not used in the shown code; the default parser comes from
        /// OpenTracingMessageHandlerConfig.
        /// </summary>
        private static System.Action<ISpanBuilder, HttpRequestMessage> GetDefaultParseHttpRequestMessage()
        {
            return (builder, request) =>
            {
                HeadersTagHandler.Instance.TagHeaders(builder, request.Headers);
            };
        }

        /// <param name="config">
        /// If no configuration passed in then you will get DEFAULT version
        /// parseHttpRequestMessage     -   Set default http request headers to tag over the tracer
        /// parseHttpResponseMessage    -   No headers will be tagged by default below is one example
        /// <![CDATA[
        /// (span, responseMessage) =>
        ///     HeadersTagHandler.Instance.TagHeaders(span, responseMessage.Headers);
        /// ]]>
        /// OtExtensions.ParseHttpResponse parse the response message based on the config and tags to the span accordingly such as
        ///     http status code.
        /// and sends an error message if any bad response comes or if there is any exceptions, if none is passed in application will
        ///     use the DEAFULT one from the ot config
        /// </param>
        public OpenTracingMessageHandler(OpenTracingMessageHandlerConfig config = null)
            : this(new HttpClientHandler(), config)
        {
        }

        public OpenTracingMessageHandler(
            HttpMessageHandler innerHandler,
            OpenTracingMessageHandlerConfig config = null)
            : base(innerHandler)
        {
            // The default config is built once here, so a HeadersTagHandler instance swapped in
            // later is still seen, but a response parser set later is not.
            Config = config ?? OpenTracingMessageHandlerConfig.GetDefaultConfig();
        }

        protected override async Task<HttpResponseMessage> SendAsync(
            HttpRequestMessage request,
            CancellationToken cancellationToken)
        {
            // The scope is disposed after the response or exception is handled, so the span covers
            // the whole call.
            using (var span = GenerateSpan(request))
            {
                try
                {
                    // Inject context into request header
                    request.Headers.InjectOpenTracingHeaders(span.Span.Context);

                    var response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

                    // Tag span with response http code & errors if any
                    span.Span.ParseHttpResponse(
                        response: response,
                        responseParser: Config.ParseHttpResponseMessage,
                        true);

                    return response;
                }
                catch(System.Exception e)
                {
                    // The error is logged on the span and then rethrown unchanged, so callers
                    // still see the failure.
                    span.Span.LogException(e);

                    throw;
                }
            }
        }

        public static OpenTracingMessageHandler GetTracedHttpClientHandler()
        {
            return new OpenTracingMessageHandler(new HttpClientHandler(), null);
        }
    }
}
