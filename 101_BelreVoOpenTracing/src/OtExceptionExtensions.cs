using System;
using System.Collections.Generic;
using System.Json;
using System.Linq;
using OpenTracing;
using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Turns exceptions into OpenTracing log fields, nesting inner exceptions as JSON text.
    /// </summary>
    public static class OtExceptionExtensions
    {
        /// <summary>
        /// Returns a dictionary to be used with logging
        /// https://opentracing.io/specification/
        /// This requires a span to already be started
        /// </summary>
        public static Dictionary<string, object> ToLogFields(this Exception e)
        {
            var errorLogFields = new Dictionary<string, object>()
            {
                {"error.kind", e.GetType().Name},
                {"message", e.Message},
                {"event", Values.Error},
                {"error.hresult", e.HResult}
            };

            if (!OpenTracingSetup.Config.ExcludeStackTraceInLogs)
            {
                // The stack value may be null for an exception that was never thrown; it is still
                // added.
                errorLogFields.Add("stack", e.StackTrace);
            }

            e.ParseInnerExceptions(errorLogFields);

            return errorLogFields;
        }

        /// <summary>
        /// Logs the message as an error to the active span, without setting the error tag
        /// </summary>
        /// <param name="message">Custom/additional info about the error</param>
        public static void LogErrorToActiveSpan(this string message)
        {
            // Uses the context-bound tracer override when one is set, otherwise the global tracer.
            var span = TracerInfo.GlobalTracer.ActiveSpan;

            if (span == null)
            {
                return;
            }

            LogError(span: span, message: message);
        }

        /// <summary>
        /// Logs it into the span with error tag set to true
        /// Use this method when HTTP response throws error such as 4XX/5XX.
        /// It will set Error to True.
        /// </summary>
        public static ISpan LogException(this ISpan span, Exception e)
        {
            return span.LogError(logKv: e.ToLogFields());
        }

        /// <summary>
        /// Logs it to the span without the error tag set to true.
        /// Whatever opentracing platform is being used decides what to do with Errors w/e.
        /// There are scenarios which repopulate different treatment that is why this method is available.
        /// Example of party is Business Exception in (FDSAB, Lima, TORVOZO) family which should not set this tag to True.
        /// </summary>
        public static ISpan LogExceptionWithoutErrorTag(this ISpan span, Exception e)
        {
            return span.LogError(logKv: e.ToLogFields(), setErrorTag: false);
        }

        /// <summary>
        /// Defaults to not setting the error tag, unlike the dictionary overload, which defaults to
        /// setting it.
        /// </summary>
        public static ISpan LogError(
            this ISpan span,
            string message,
            string stackTrace = null,
            bool setErrorTag = false)
        {
            var errorLogFields = new Dictionary<string, object>()
            {
                {"message", message},
                {"event", Values.Error}
            };

            if (stackTrace != null)
            {
                errorLogFields.Add("stack", stackTrace);
            }

            return span.LogError(logKv: errorLogFields, setErrorTag: setErrorTag);
        }

        public static ISpan LogErrorWithErrorTag(
            this ISpan span,
            string message,
            string stackTrace = null)
        {
            return span.LogError(
                message: message,
                stackTrace: stackTrace,
                setErrorTag: true);
        }

        public static ISpan LogError(
            this ISpan span,
            Dictionary<string, object> logKv,
            bool setErrorTag = true)
        {
            if (setErrorTag)
            {
                Tags.Error.Set(span, true);
            }

            span.Log(logKv); // Set Exceptions Details to LightStep

            return span;
        }

        public static void ParseInnerExceptions(this Exception e, Dictionary<string, object> logsKv)
        {
            if (e is AggregateException ae)
            {
                // Stored as a JSON string because log values here are flat; nested levels stay
                // JSON inside that string.
                logsKv.Add("error.inner_exceptions", ParseInnerExceptions(ae).ToString());
            }
            else if (e.InnerException != null)
            {
                logsKv.Add("error.inner_exception", ParseInnerException(e.InnerException).ToString());
            }
        }

        /// <summary>
        /// Recurses without a depth limit, so an exception chain that loops back on itself would
        /// never end.
        /// </summary>
        public static JsonValue ParseInnerException(this Exception e)
        {
            var ieData = new JsonObject
            {
                {"error.kind", e.GetType().Name},
                {"message", e.Message},
                {"error.hresult", e.HResult}
            };

            if (!OpenTracingSetup.Config.ExcludeStackTraceInLogs)
            {
                ieData.Add("stack", e.StackTrace);
            }

            if (e is AggregateException ae)
            {
                ieData.Add("error.inner_exceptions", ParseInnerExceptions(ae));
            }
            else if (e.InnerException != null)
            {
                ieData.Add("error.inner_exception", ParseInnerException(e.InnerException));
            }

            return ieData;
        }

        public static JsonValue ParseInnerExceptions(this AggregateException ae)
        {
            return new JsonArray(ae.InnerExceptions.Select(ie => ParseInnerException(ie)));
        }

        public static void LogExceptionToActiveSpan(this Exception e)
        {
            var span = TracerInfo.GlobalTracer.ActiveSpan;

            if (span == null)
            {
                return;
            }

            span.LogException(e);
        }
    }
}
