/*
 * Copies selected request header values onto tracing spans. A list of header-to-tag pairs drives
 * every overload: for each pair whose header is present, the header's value is set as that tag.
 * The tag goes either on a span builder before the span starts or on a span that is already
 * running. The outer overloads take web request contexts or HttpClient request messages and only
 * pass their header collection to the inner loops. A shared static instance, which can be replaced
 * at startup, is what other tracing code uses by default.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using OpenTracing;
using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    public class HeadersTagHandler
    {
        public const string LimaPrefix = "X-Lima-";
        public const string LimaUsername = "X-Lima-Username";
        public const string LimaSerial = "X-Lima-Serial";
        public const string LimaOriginalUsername = "X-Lima-Original-Username";
        public const string LimaOriginalSerial = "X-Lima-Original-Serial";
        public const string LimaUserType = "X-Lima-Usertype";

        // Refers to calls that come via TORVOZO call (aka TORVOZO CA 1.0 Wrapper)
        public const string TorvozoRequestKey = "X-Torvozo-Request-Key";

        /// <summary>
        /// Fixed at construction; every tagging overload walks this list in order.
        /// </summary>
        public readonly HeaderTagInfo[] HeaderInfoList;

        public static readonly HeaderTagInfo[] DefaultHeaderInfoList = new[]
        {
            new HeaderTagInfo(LimaUsername, FdsTags.LimaUser),
            new HeaderTagInfo(LimaSerial, FdsTags.LimaSerial),
            new HeaderTagInfo(LimaOriginalUsername, FdsTags.LimaOriginalUser),
            new HeaderTagInfo(LimaOriginalSerial, FdsTags.LimaOriginalSerial),
            new HeaderTagInfo(LimaUserType, FdsTags.LimaUserType),
            new HeaderTagInfo(TorvozoRequestKey, FdsTags.FdsRequestKey)
        };

        /// <summary>
        /// Shared handler that the default request parser and the server request handler read on
        /// each call, so replacing it through UpdateInstance affects spans tagged after the swap;
        /// it starts with the default list.
        /// </summary>
        public static HeadersTagHandler Instance { get; private set; } = new HeadersTagHandler();

        public static void UpdateInstance(HeadersTagHandler headersTagHandler)
        {
            Instance = headersTagHandler;
        }

        private HeadersTagHandler()
        {
            HeaderInfoList = DefaultHeaderInfoList;
        }

        public HeadersTagHandler(IEnumerable<HeaderTagInfo> tagInfos)
        {
            // An array passed in is reused rather than copied, so later edits to that array show
            // up here; any other sequence is copied once. A null sequence makes ToArray throw.
            HeaderInfoList = tagInfos as HeaderTagInfo[] ?? tagInfos.ToArray();
        }

        #region SpanBuilder

        public ISpanBuilder TagHeaders(ISpanBuilder builder, HttpContext context)
        {
            return TagHeaders(builder, context.Request.Headers);
        }

        public ISpanBuilder TagHeaders(ISpanBuilder builder, HttpRequest request)
        {
            return TagHeaders(builder, request.Headers);
        }

        /// <summary>
        /// NameValueCollection returns null for a missing header, so an absent header adds no tag
        /// rather than an empty one; a header sent several times comes back as one comma-joined
        /// string.
        /// </summary>
        public ISpanBuilder TagHeaders(ISpanBuilder builder, NameValueCollection headers)
        {
            foreach (var n in HeaderInfoList)
            {
                var value = headers[n.Header];

                if (value != null)
                {
                    // WithTag returns the builder for chaining, so the result is reassigned and
                    // later returned.
                    builder = builder.WithTag(n.Tag, value);
                }
            }

            return builder;
        }
        #endregion

        #region ISpan

        public void TagHeaders(ISpan span, HttpContext context)
        {
            TagHeaders(span, context.Request.Headers);
        }

        public void TagHeaders(ISpan span, HttpRequest request)
        {
            TagHeaders(span, request.Headers);
        }

        public void TagHeaders(ISpan span, NameValueCollection headers)
        {
            foreach (var n in HeaderInfoList)
            {
                var value = headers[n.Header];

                if (value != null)
                {
                    span.SetTag(n.Tag, value);
                }
            }
        }
        #endregion

        #region HttpResponseMessage

        public ISpanBuilder TagHeaders(ISpanBuilder builder, HttpRequestMessage request)
        {
            return TagHeaders(builder, request.Headers);
        }

        /// <summary>
        /// HttpHeaders can hold several values per name and only the first is tagged; for example,
        /// two X-Lima-Serial values A and B give the tag value A.
        /// </summary>
        public ISpanBuilder TagHeaders(ISpanBuilder builder, HttpHeaders headers)
        {
            foreach (var n in HeaderInfoList)
            {
                if (headers.TryGetValues(n.Header, out var values))
                {
                    builder = builder
                        .WithTag(n.Tag, values.First());
                }
            }

            return builder;
        }

        public void TagHeaders(ISpan span, HttpRequestMessage request)
        {
            TagHeaders(span, request.Headers);
        }

        /// <summary>
        /// Same walk as the builder overload, but it sets tags directly on a span that has already
        /// started.
        /// </summary>
        public void TagHeaders(ISpan span, HttpHeaders headers)
        {
            foreach (var n in HeaderInfoList)
            {
                if (headers.TryGetValues(n.Header, out var values))
                {
                    span.SetTag(n.Tag, values.First());
                }
            }
        }
        #endregion
    }
}
