/*
 * Runs a handler object by reflection and turns what it returns into a serialized result.
 * InvokeAsync calls InvokeRawAsync, then passes the value to PrimitivesResultHelper.
 * InvokeRawAsync checks its inputs and finds a public InvokeAsync or Invoke method. It then parses
 * the raw arguments against that method's parameters, calls it and awaits any Task it returns.
 * Last, it drops the value when the declared return type is a plain Task. Each step writes a debug
 * log, and any failure is logged once at the top level and rethrown.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers;

/// <summary>
/// A class containing methods to invoke primitive handlers and convert results.
/// </summary>
public static class PrimitiveHandlerInvoker
{
    /// <summary>
    /// Invokes a primitive handler (commonly PowerPoint, could be applied to other handlers as well in the future).
    /// </summary>
    /// <param name="handler">The handler to be invoked.</param>
    /// <param name="arguments">The arguments to be passed to the invoked method.</param>
    /// <returns>The result serialized into a <see cref="PrimitiveResult"/>.</returns>
    public static async Task<object> InvokeAsync(object handler, IReadOnlyList<object> arguments)
    {
        // Serialization runs only after the raw result has been fully awaited and normalized.
        var result = await InvokeRawAsync(handler, arguments);
        return SerializeResult(result);
    }

    internal static async Task<object> InvokeRawAsync(object handler, IReadOnlyList<object> arguments)
    {
        // The type name is read before the null checks so the debug line below can still log a
        // null handler or null arguments before the exception is thrown.
        string? handlerTypeName = handler?.GetType().FullName;

        Utilities.Office.OfficeLogger.Debug($"{handlerTypeName} handler was invoked with {arguments?.Count.ToString() ?? "null"} arguments.");

        if (handler == null)
        {
            throw new ArgumentNullException(nameof(handler));
        }

        if (arguments == null)
        {
            throw new ArgumentNullException(nameof(arguments));
        }

        // Every failure inside, including the exceptions translated by InvokeHandler, is logged
        // here, and the bare throw keeps its original stack trace.
        try
        {
            var invokeMethod = GetInvokeMethod(handler);

            Utilities.Office.OfficeLogger.Debug($"Found invoke method: {invokeMethod.Name} on handler {handlerTypeName}");

            var parsedArgs = PrimitiveHandlerArgumentsParser.Parse(invokeMethod, arguments);

            Utilities.Office.OfficeLogger.Debug($"Arguments parsed successfully for method {invokeMethod.Name}.");

            var result = InvokeHandler(handler, invokeMethod, parsedArgs);

            var awaitedResult = await TryAwaitTaskAsync(result);

            Utilities.Office.OfficeLogger.Debug($"Handler was invoked successfully for method {invokeMethod.Name} and result was awaited.");

            var rawResult = GetRawResult(awaitedResult, invokeMethod.ReturnType);

            Utilities.Office.OfficeLogger.Debug($"{handlerTypeName} handler was completed successfully. Result type: {rawResult?.GetType().FullName ?? "null"}");

            return rawResult;
        }
        catch (Exception invokeException)
        {
            Utilities.Office.OfficeLogger.Error($"An exception occurred during invoke method for handler {handlerTypeName}.\nStackTrace:\n{invokeException.StackTrace}.\n\n", invokeException);
            throw;
        }
    }

    private static MethodInfo GetInvokeMethod(object handler)
    {
        var type = handler.GetType();

        Utilities.Office.OfficeLogger.Debug($"Attempting to find InvokeAsync or Invoke method on type {type.Name}");

        // InvokeAsync is preferred, so Invoke is used only when the type has no public
        // InvokeAsync. Lookup is by name alone, so an overloaded name makes GetMethod throw
        // AmbiguousMatchException, which the caller's catch logs and rethrows.
        var method = type.GetMethod("InvokeAsync") ?? type.GetMethod("Invoke");

        if (method == null)
        {
            Utilities.Office.OfficeLogger.Error($"Handler of type {type.Name} does not have an Invoke or InvokeAsync method.");
            throw new InvalidOperationException($"Handler of type {type.Name} does not have an Invoke or Invoke method.");
        }

        Utilities.Office.OfficeLogger.Debug($"Found method {method.Name} for handler type {type.Name}");

        return method;
    }

    /// <summary>
    /// Serializes a result into a <see cref="PrimitiveResult"/>.
    /// </summary>
    /// <param name="result">The result to be serialized.</param>
    /// <returns>The result of the serialization as <see cref="PrimitiveResult"/>.</returns>
    internal static object? SerializeResult(object? result) => PrimitivesResultHelper.SerializeResult(result);

    private static object? InvokeHandler(object handler, MethodInfo method, object[] parsedArgs)
    {
        Utilities.Office.OfficeLogger.Debug($"Invoking method {method.Name} on handler {handler.GetType().FullName}");

        try
        {
            // Reflection wraps anything thrown by the handler itself in TargetInvocationException,
            // while an ArgumentException here comes from parsed values that don't fit the
            // parameters.
            var result = method.Invoke(handler, parsedArgs);

            Utilities.Office.OfficeLogger.Debug($"Method {method.Name} invoked successfully.");

            return result;
        }
        catch (ArgumentException argumentException)
        {
            Utilities.Office.OfficeLogger.Error($"InvalidArgumentPrimitiveException while invoking {method.Name} on {handler.GetType().FullName}. Exception: {argumentException.Message}");
            throw new Exceptions.InvalidArgumentPrimitiveException("Could not call the handler due to invalid argument(s).", argumentException);
        }
        catch (TargetInvocationException targetInvocationException)
        {
            // The inner exception's message and stack trace are logged before rethrowing, because
            // rethrowing it with throw starts a new stack trace from this point.
            var innerException = targetInvocationException.InnerException ?? targetInvocationException;
            Utilities.Office.OfficeLogger.Error($"TargetInvocationException (or its inner exception) while invoking {method.Name} on {handler.GetType().FullName}. Exception: {innerException.Message} \nStackTrace: {innerException.StackTrace}");
            // The handler's own exception is unwrapped so callers see it instead of the reflection
            // wrapper. The wrapper is rethrown only when it has no inner exception.
            if (targetInvocationException.InnerException is not null)
                throw targetInvocationException.InnerException;
            throw;
        }
    }

    private static async Task<object?> TryAwaitTaskAsync(object? result)
    {
        // Synchronous Invoke methods, and any non-Task return value, pass through unchanged.
        if (result is not Task task)
        {
            Utilities.Office.OfficeLogger.Debug($"Result in {nameof(TryAwaitTaskAsync)} is not a Task ({result?.GetType().FullName}), returning directly.");
            return result;
        }

        Utilities.Office.OfficeLogger.Debug($"Result in {nameof(TryAwaitTaskAsync)} is a Task, awaiting completion.");

        // Awaiting lets a faulted or cancelled handler task throw here. ConfigureAwait(false)
        // means the rest of the method need not resume on the caller's context.
        await task.ConfigureAwait(false);

        // The Result property is read from the runtime type. The object behind a method declared
        // as plain Task may itself be a generic task with a placeholder Result, which is why
        // GetRawResult checks the declared type afterwards.
        var resultProperty = task.GetType().GetRuntimeProperty(nameof(Task<object>.Result));
        return resultProperty == null ? null : resultProperty.GetValue(task);
    }

    private static object? GetRawResult(object? result, Type methodReturnType)
    {
        Utilities.Office.OfficeLogger.Debug($"Getting raw result. Input result type: {result?.GetType().FullName}, Method return type: {methodReturnType.FullName}");

        if (result == null)
        {
            return null;
        }

        // Example: a method declared as Task yields null even if its runtime task produced a
        // value, while one declared as Task<string> keeps its string. Non-Task return types keep
        // their value too.
        var isTask = typeof(Task).IsAssignableFrom(methodReturnType);
        var isGenericTask = methodReturnType.IsGenericType && methodReturnType.GetGenericTypeDefinition() == typeof(Task<>);

        if (isTask && !isGenericTask)
        {
            return null;
        }

        return result;
    }
}
