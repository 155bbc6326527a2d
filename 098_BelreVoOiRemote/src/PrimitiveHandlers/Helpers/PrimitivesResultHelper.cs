using BelreVo.Utilities.Office;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;
using Newtonsoft.Json;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Manages the creation of <see cref="PrimitivesResultError" />.
    /// </summary>
    public static class PrimitivesResultHelper
    {
        /// <summary>
        /// Converts an exception to <see cref="PrimitivesResultError" />.
        /// </summary>
        /// <typeparam name="T">The type of the <see cref="PrimitivesResultError.ContextData"/>.</typeparam>
        /// <param name="ex">The exception to convert.</param>
        /// <param name="context">The optional context.</param>
        /// <param name="hostMessage">The optional specific host message.</param>
        /// <returns>Returns the <see cref="PrimitivesResultError"/> based on the exception given.</returns>
        public static PrimitivesResultError<T> ToPrimitivesResultError<T>(this Exception ex, T context = default, string? hostMessage = null)
        {
            // The error code comes from the exception type. Only "InternalError" is logged, so
            // errors caused by expected input are not written to the log.
            string errorCode = PrimitivesErrorCodesConverter.ConvertFromException(ex);

            // When a host message is given, it is used in place of the exception-based
            // constructor.
            var resultError = hostMessage == null
                ? new PrimitivesResultError<T>(ex, errorCode, context)
                : new PrimitivesResultError<T>(errorCode, hostMessage, context);

            if (errorCode == "InternalError")
            {
                OfficeLogger.Error($"Unexpected primitive handler error. Code: {errorCode}.", ex);
            }

            return resultError;
        }

        /// <summary>
        /// Creates a <see cref="PrimitivesResult{TData, TContext}"/> with a single <see cref="PrimitivesResultError{TContext}"/> and the host message.
        /// </summary>
        /// <typeparam name="TData">The primitive result data.</typeparam>
        /// <typeparam name="TContext">The primitive context</typeparam>
        /// <param name="errorCode">The primitive result error code.</param>
        /// <param name="hostMessage">The primitive host message.</param>
        /// <returns>Returns a <see cref="PrimitivesResult&lt;TData, TContext>"/> with <see cref="PrimitivesResult{TData, TContext}.Errors"/>.</returns>
        public static PrimitivesResult<TData, TContext> CreateSingleErrorResult<TData, TContext>(string? errorCode, string hostMessage)
        {
            // The context is left at its default value because a single top-level error has no
            // item it belongs to.
            var errors = new[] { new PrimitivesResultError<TContext>(errorCode, hostMessage, default!) };
            return new PrimitivesResult<TData, TContext>(errors);
        }

        /// <summary>
        /// Serializes the result of a primitive into a <see cref="string"/>.
        /// </summary>
        /// <param name="result">The result to serialize.</param>
        /// <returns>The result serialized as <see cref="string"/>.</returns>
        public static object? SerializeResult(object? result)
        {
            // Strings and null are returned as they are. Other class or interface instances become
            // JSON, while value types such as int or bool pass through unchanged.
            if (result is not (null or string)
                && result.GetType() is { IsClass: true } or { IsInterface: true })
            {
                OfficeLogger.Debug($"Serializing result of type {result.GetType().FullName} to JSON.");
                return JsonConvert.SerializeObject(result, JsonSettingsProvider.DefaultJsonSerializerSettings);
            }

            return result;
        }
    }
}
