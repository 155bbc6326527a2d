/*
 * Wraps a primitive handler in a browser-callable function that runs it, logs the outcome and
 * reports back through a callback. Each call starts a completion-log operation and creates a trace
 * ID. It then invokes the handler and serializes what comes back. A result that carries errors is
 * still sent through OnSuccess, but with the trace ID attached. A thrown exception is first
 * offered to PrimitivesResultExceptionConverter. Only if that does not convert it is the exception
 * turned into a PrimitivesError and sent through OnError. The completion-log operation is ended in
 * a finally block on every path.
 */
using System;
using System.Linq;
using BelreVo.Interop.Browser;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
    /// <summary>
    /// Helpers relevant to for primitive JS handlers.
    /// </summary>
    public static class PrimitiveHandlerJSConverter
    {
        public static JSAPIResultFunction ConvertToJSFunctionHandler(IPrimitiveHandler handler)
        {
            return ConvertToJSFunctionHandler(handler, new ErrorConverter());
        }

        /// <summary>
        /// This overload takes the error-code converter as a parameter; the public overload passes
        /// the built-in ErrorConverter.
        /// </summary>
        internal static JSAPIResultFunction ConvertToJSFunctionHandler(IPrimitiveHandler handler, IPrimitivesErrorCodesConverter errorCodeConverter)
        {
            return new JSAPIResultFunction(async (arguments, callback) =>
            {
                var completionLogger = new SafeCompletionLogger();
                var loggingOperationId = completionLogger.Start($"OIRemotePrimitive.{handler.Name}");
                // One trace ID per invocation is used in the error logs, in the error result and
                // in PrimitivesError, so a reported error can be matched to its log entry.
                var traceId = Guid.NewGuid().ToString();
                try
                {
                    // Handlers implementing IExplicitPrimitiveHandler receive the raw arguments.
                    // All others go through PrimitiveHandlerInvoker with the arguments cast into
                    // an object array.
                    var baseResult = handler is IExplicitPrimitiveHandler explicitHandler
                        ? await explicitHandler.InvokeAsync(arguments)
                        : await PrimitiveHandlerInvoker.InvokeRawAsync(handler, arguments.Cast<object>().ToArray());

                    // WithTraceId returns a new result that carries the trace ID. The logged error
                    // text is built from the original result's errors.
                    if (baseResult is IPrimitivesResult primitivesResult && primitivesResult.HasError)
                    {
                        var errorResult = PrimitiveHandlerInvoker.SerializeResult(primitivesResult.WithTraceId(traceId));
                        OfficeLogger.Error($"Primitive handler with name {handler.Name} returned a PrimitivesResult with errors.\n\nTrace ID: {traceId}.\n\nErrors: {primitivesResult.ErrorsToJToken()?.ToString(Formatting.None)}");
                        callback.OnSuccess(errorResult);
                        return;
                    }

                    var result = PrimitiveHandlerInvoker.SerializeResult(baseResult);
                    OfficeLogger.Debug(result != null
                        ? $"Primitive handler {handler.Name} successful with result: {result}."
                        : $"Primitive handler {handler.Name} successful with no result.");
                    callback.OnSuccess(result);
                }
                catch (Exception e)
                {
                    OfficeLogger.Error($"An unexpected error occurred while executing a primitive handler with name {handler.Name}.\n\nTrace ID: {traceId}.", e);
                    // If the exception converts to a result, the caller receives it as a success
                    // payload and OnError is skipped.
                    if (PrimitivesResultExceptionConverter.TryConvert(handler, e, traceId, out var extensionResult))
                    {
                        callback.OnSuccess(extensionResult);
                        return;
                    }
                    // The error code is resolved first because the sanitizer takes it as input.
                    var errorCode = errorCodeConverter.ConvertFromException(e);
                    var errorHostMessage = PrimitivesErrorMessageSanitizer.Sanitize(e, errorCode);
                    var primitivesError = new PrimitivesError(errorCode, errorHostMessage, traceId);
                    callback.OnError(primitivesError.ToJsonString());
                }
                finally
                {
                    completionLogger.End(loggingOperationId);
                }
            });
        }

        /// <summary>
        /// Forwards to the static PrimitivesErrorCodesConverter so that it fits the injectable
        /// interface.
        /// </summary>
        private class ErrorConverter : IPrimitivesErrorCodesConverter
        {
            public string ConvertFromException(Exception exception)
            {
                return PrimitivesErrorCodesConverter.ConvertFromException(exception);
            }
        }
    }
}
