/*
 * Turns an exception thrown by a primitive handler into the same serialized PrimitivesResult shape
 * that the handler would return on success. It uses reflection on the handler's InvokeAsync or
 * Invoke method to learn the result and error type arguments. It then builds a one-error result
 * with the mapped error code, attaches the trace id, and serializes it with the default JSON
 * settings.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Reflection;
using System.Threading.Tasks;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.Utilities.Office;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
	internal static class PrimitivesResultExceptionConverter
	{
		private static readonly Type PrimitivesResultOpenType = typeof(PrimitivesResult<,>);
		private static readonly Type TaskOpenType = typeof(Task<>);

		/// <summary>
		/// Tries to convert an exception into a serialized PrimitivesResult whose
		/// type is inferred from the handler's declared return type.
		/// Returns false if the handler does not declare a PrimitivesResult return type.
		/// </summary>
		internal static bool TryConvert(
			IPrimitiveHandler handler,
			Exception exception,
			string traceId,
			out object result)
		{
			result = null;
			try
			{
				// GetMethod looks up public members of the runtime type. If the name is overloaded
				// it throws AmbiguousMatchException, which the outer catch turns into a false
				// return.
				var invokeMethod = handler.GetType().GetMethod("InvokeAsync")
								   ?? handler.GetType().GetMethod("Invoke");
				if (invokeMethod == null)
				{
					return false;
				}

				var returnType = invokeMethod.ReturnType;
				// Unwraps Task<T>, so Task<PrimitivesResult<A, B>> and a synchronous
				// PrimitivesResult<A, B> both reach the check below as PrimitivesResult<A, B>.
				if (returnType.IsGenericType && returnType.GetGenericTypeDefinition() == TaskOpenType)
				{
					returnType = returnType.GetGenericArguments()[0];
				}

				if (!returnType.IsGenericType
					|| returnType.GetGenericTypeDefinition() != PrimitivesResultOpenType)
				{
					return false;
				}

				var typeArgs = returnType.GetGenericArguments();
				var tResult = typeArgs[0];
				var tErrorResult = typeArgs[1];

				var errorCode = PrimitivesErrorCodesConverter.ConvertFromException(exception);
				var errorType = typeof(PrimitivesResultError<>).MakeGenericType(tErrorResult);
				// For a value-type error payload the third constructor argument is its default
				// instance; for a reference type it is null.
				var slideWithName = tErrorResult.IsValueType ? Activator.CreateInstance(tErrorResult) : null;
				var error = Activator.CreateInstance(errorType, exception, errorCode, slideWithName);

				// The error must sit in a list typed to the constructed error type so that the
				// generic PrimitivesResult constructor accepts it.
				var errorsList = (IList)Activator.CreateInstance(typeof(System.Collections.Generic.List<>).MakeGenericType(errorType));
				errorsList.Add(error);

				var exceptionResult = (IPrimitivesResult)Activator.CreateInstance(
					PrimitivesResultOpenType.MakeGenericType(tResult, tErrorResult),
					errorsList);
				result = JsonConvert.SerializeObject(exceptionResult.WithTraceId(traceId), JsonSettingsProvider.DefaultJsonSerializerSettings);
				return true;
			}
			catch (Exception e)
			{
				// Any reflection or serialization failure is logged and reported as false, leaving
				// result null, so callers must handle the exception some other way.
				OfficeLogger.Error($"Exception while converting primitive result exception", e);
				return false;
			}
		}
	}
}
