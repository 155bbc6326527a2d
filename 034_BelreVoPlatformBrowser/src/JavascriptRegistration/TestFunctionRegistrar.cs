/*
 * Stores JSAPIFunction handlers by namespace and function name so that a test can call one
 * directly. Action<Array> handlers are wrapped into JSAPIFunction, and public registrations go
 * into the same table as namespaced ones. The async and result-callback overloads throw
 * NotSupportedException. ExecuteStoredFunction runs a stored handler and returns whatever the
 * handler left in its result parameter.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// This class is used when testing a registered function
    /// Whatever register a function on a registry can store function into TestFunctionRegistrar so that
    /// the test can then call that function
    /// </summary>
    public class TestFunctionRegistrar : PromiseFunctionRegistry
    {
        private readonly Dictionary<string, Dictionary<string, JSAPIFunction>> storedFunctions = new Dictionary<string, Dictionary<string, JSAPIFunction>>();
        private readonly List<Delegate> delegates = new List<Delegate>();

        public void RegisterFunction(string functionName, string namespaceName, JSAPIFunction callback)
        {
            if (!storedFunctions.ContainsKey(namespaceName))
            {
                storedFunctions[namespaceName] = new Dictionary<string, JSAPIFunction>();
            }

            // The indexer overwrites, so registering the same name twice keeps only the latest
            // handler, unlike JSPromiseRegistryImpl, whose Add throws.
            storedFunctions[namespaceName][functionName] = callback;

            // Every handler is also appended here, including ones later overwritten in
            // storedFunctions.
            delegates.Add(callback);
        }

        public void RegisterFunction(string functionName, string namespaceName, Action<Array> callback)
        {
            // The result parameter is left untouched, so executing this wrapper returns the fresh
            // object that ExecuteStoredFunction started with.
            JSAPIFunction functionWrapper = (Array arguments, ref object ignoredResult) => { callback(arguments); };

            RegisterFunction(functionName, namespaceName, functionWrapper);
        }

        public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentParserFunction)
        {
            throw new NotSupportedException();
        }

        public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            throw new NotSupportedException();
        }

        public void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            throw new NotSupportedException();
        }

        public void RegisterPublicFunction(string functionName, string namespaceName, JSAPIFunction callback)
        {
            // Public functions share storedFunctions with namespaced ones, so registrations with
            // the same namespace and function names overwrite each other.
            RegisterFunction(functionName, namespaceName, callback);
        }

        public void RegisterPublicFunction(string functionName, string namespaceName, Action<Array> callback)
        {
            RegisterFunction(functionName, namespaceName, callback);
        }

        public void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentParserFunction)
        {
            throw new NotSupportedException();
        }

        public void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            throw new NotSupportedException();
        }

        public void RegisterPublicFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            throw new NotSupportedException();
        }

        public object ExecuteStoredFunction(string functionName, string namespaceName, Array args)
        {
            // The result starts as a new object, not null, so a handler that assigns nothing
            // returns that object.
            object result = new object();
            // An unknown namespace or function name throws KeyNotFoundException.
            storedFunctions[namespaceName][functionName](args, ref result);
            return result;
        }
    }
}
