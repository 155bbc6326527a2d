/*
 * Turns a raw RPC argument list into an object array that matches a handler method's parameters.
 * Parse checks the argument count against the required parameters and warns about extra arguments.
 * It then walks the parameters in order: missing trailing arguments become Type.Missing, a null
 * for a non-nullable value type is rejected, a string meant for a non-string parameter is
 * deserialized as JSON, and anything else is passed through unchanged. Arguments beyond the
 * parameter list are left out of the output.
 */
using BelreVo.Utilities.Office;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Parses the arguments received from RPC into the expected type of the primitive methods.
    /// </summary>
    public static class PrimitiveHandlerArgumentsParser
    {
        /// <summary>
        /// Parses the arguments to conform to the parameter types of the handler.
        /// </summary>
        /// <param name="handlerMethodInfo">The handler method info.</param>
        /// <param name="arguments">The arguments to parse.</param>
        /// <returns>The parsed array of objects.</returns>
        public static object?[] Parse(MethodBase handlerMethodInfo, IReadOnlyList<object> arguments)
        {
            if (handlerMethodInfo == null)
            {
                throw new ArgumentNullException(nameof(handlerMethodInfo));
            }

            if (arguments == null)
            {
                throw new ArgumentNullException(nameof(arguments));
            }

            ParameterInfo[] parameters = handlerMethodInfo.GetParameters();

            // Optional parameters don't count, so a method with one required and one optional
            // parameter accepts one or two arguments.
            int requiredParameterCount = parameters.Count(p => !p.IsOptional);

            if (arguments.Count < requiredParameterCount)
            {
                throw new InvalidArgumentPrimitiveException(
                    $"Received fewer arguments than expected. " +
                    $"{requiredParameterCount} arguments are required.");
            }

            if (arguments.Count > parameters.Length)
            {
                // Extra arguments only log a warning; the loop below reads at most
                // parameters.Length items, so the extras are ignored.
                OfficeLogger.Warn(
                    $"Received more arguments ({arguments.Count}) than expected " +
                    $"({parameters.Length}).");
            }

            var deserializedArguments = new List<object?>();
            for (var argumentIndex = 0; argumentIndex < parameters.Length; argumentIndex++)
            {
                if (argumentIndex >= arguments.Count)
                {
                    // Since C# places optional parameters after required ones, the count check
                    // above means that only optional positions reach this point; Type.Missing
                    // marks them as omitted.
                    deserializedArguments.Add(Type.Missing);
                    continue;
                }

                var parameterType = parameters[argumentIndex].ParameterType;
                var argument = arguments[argumentIndex];

                // Only Nullable<T> counts here; reference types get past the null check through
                // the IsValueType test instead.
                var isNullable = Nullable.GetUnderlyingType(parameterType) != null;

                // A null argument for an int parameter is rejected, while a null for int? or for
                // string is passed along.
                if (argument == null && !isNullable && parameterType.IsValueType)
                {
                    throw new InvalidArgumentPrimitiveException(
                        $"Parameter at position {argumentIndex + 1} is a non-nullable " +
                        $"value type and argument received was null.");
                }

                // For an int[] parameter the string "[1,2]" is parsed as JSON into an array, and
                // for an int parameter "5" becomes 5. For a string parameter the text is kept
                // verbatim and is never JSON-decoded.
                if (parameterType != typeof(string) && argument is string jsonString)
                {
                    var deserializedArgument = DeserializeJsonString(jsonString, parameterType);
                    deserializedArguments.Add(deserializedArgument);
                    continue;
                }

                // Non-string arguments are added with no conversion or type check.
                deserializedArguments.Add(argument);
            }

            return deserializedArguments.ToArray();
        }

        /// <summary>
        /// Deserializes a given JSON string to the wanted object type.
        /// </summary>
        /// <param name="jsonString">The JSON string to deserialize.</param>
        /// <param name="type">The type.</param>
        /// <returns>Returns the deserialized result.</returns>
        /// <exception cref="InvalidArgumentPrimitiveException">Invalid JSON argument.</exception>
        private static object? DeserializeJsonString(string jsonString, Type type)
        {
            // Any deserializer failure is wrapped in InvalidArgumentPrimitiveException with the
            // original as the inner exception, so callers see one error type for bad JSON.
            try
            {
                return JsonConvert.DeserializeObject(
                    jsonString,
                    type,
                    JsonSettingsProvider.DefaultJsonSerializerSettings);
            }
            catch (Exception ex)
            {
                throw new InvalidArgumentPrimitiveException(
                    "The received JS promise registry was called with an invalid JSON argument.",
                    ex);
            }
        }
    }
}
