/*
 * Holds the two callbacks that a traced outgoing HTTP handler runs. One tags the span builder from
 * the request before the span starts, and the other inspects the response once it arrives. The
 * defaults tag the configured request headers through the shared header handler. The default
 * response callback is taken from the global tracing setup.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using OpenTracing;
using System;

namespace BelreVo.OpenTracing
{
    public class OpenTracingMessageHandlerConfig
    {
        /// <summary>
        /// Expression-bodied, so each read builds a fresh delegate; the shared header handler is
        /// looked up only when the delegate runs, so a later UpdateInstance still applies to
        /// configs built earlier.
        /// </summary>
        public static System.Action<ISpanBuilder, HttpRequestMessage> DefaultParseHttpRequestMessage =>
            (builder, request) =>
                HeadersTagHandler.Instance.TagHeaders(builder, request.Headers);

        /// <summary>
        /// Read from the global setup config at the moment of access: a config built before Init
        /// captures the pre-Init value, which the default setup config leaves null.
        /// </summary>
        public static System.Action<ISpan, HttpResponseMessage> DefaultParseHttpResponseMessage =>
            OpenTracingSetup.Config.ParseHttpResponseMessage;

        /// <summary>
        /// May be null; the traced handler invokes it with a null-conditional call, so null means
        /// no request tagging.
        /// </summary>
        public System.Action<ISpanBuilder, HttpRequestMessage> ParseHttpRequestMessage { get; }

        public System.Action<ISpan, HttpResponseMessage> ParseHttpResponseMessage { get; }

        [Obsolete("Briefly used to support old default of not using .ConfigureAwait(false) on await")]
        public bool ContinueOnCapturedContext { get; }

        /// <summary>
        /// It generates an Http request message configuration
        /// </summary>
        /// <param name="parseHttpRequestMessage">function to set/override default prepared tags from http/openTracing into output in certain way w/ HttpRequestMessage and opentracingBuilder</param>
        /// <param name="parseHttpResponseMessage">function to set/override default prepared tags from http/openTracing into output in certain way for ResponseMessage and Span</param>
        public OpenTracingMessageHandlerConfig(
            System.Action<ISpanBuilder, HttpRequestMessage> parseHttpRequestMessage,
            System.Action<ISpan, HttpResponseMessage> parseHttpResponseMessage)
        {
            ParseHttpRequestMessage = parseHttpRequestMessage;
            ParseHttpResponseMessage = parseHttpResponseMessage;
        }

        [Obsolete("Briefly used to support old default of not using .ConfigureAwait(false) on await")]
        public OpenTracingMessageHandlerConfig(
            System.Action<ISpanBuilder, HttpRequestMessage> parseHttpRequestMessage,
            System.Action<ISpan, HttpResponseMessage> parseHttpResponseMessage,
            bool continueOnCapturedContext)
        {
            ParseHttpRequestMessage = parseHttpRequestMessage;
            ParseHttpResponseMessage = parseHttpResponseMessage;
            ContinueOnCapturedContext = continueOnCapturedContext;
        }

        /// <summary>
        /// Builds a new config on each call, taking whatever response callback the global config
        /// holds at that moment.
        /// </summary>
        public static OpenTracingMessageHandlerConfig GetDefaultConfig()
        {
            return new OpenTracingMessageHandlerConfig(DefaultParseHttpRequestMessage, DefaultParseHttpResponseMessage);
        }

        [Obsolete("Briefly used to support old default of not using .ConfigureAwait(false) on await")]
        public static OpenTracingMessageHandlerConfig GetDefaultConfig(bool continueOnCapturedContext)
        {
            return new OpenTracingMessageHandlerConfig(DefaultParseHttpRequestMessage, DefaultParseHttpResponseMessage, continueOnCapturedContext);
        }
    }
}
