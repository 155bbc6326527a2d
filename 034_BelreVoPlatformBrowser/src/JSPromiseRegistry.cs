/*
 * Maps JavaScript-callable functions to C# handlers and passes property and event registrations on
 * to callbacks supplied by the host. The abstract JSPromiseRegistry groups every registry
 * operation. JSPromiseRegistryImpl keeps a two-level table from namespace name to function name to
 * a JSAPIPromiseFunction. Each function-registering overload turns its delegate into a promise
 * function through PromiseFunctionGenerator and stores it in that table. It then calls the
 * matching constructor callback with the function and namespace names. OnPromiseFunctionCalled
 * later looks up the pair and invokes the stored function with the arguments and the success and
 * failure callbacks. Properties and events are never stored here; they are only forwarded.
 */
using BelreVo.Interop.Browser;
using BelreVo.Interop.BrowserMp;
using PropertyAccessType = BelreVo.Interop.BrowserMp.PropertyAccessType;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Every stored handler is reduced to this shape: the call's arguments plus JavaScript
    /// callbacks for success and failure.
    /// </summary>
    public delegate void JSAPIPromiseFunction(Array args, IJavaScriptFunction success, IJavaScriptFunction failure);

    public delegate Task JSAPIAsyncPromiseFunction(Array args, IJavaScriptFunction success, IJavaScriptFunction failure);
}

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Rewrites the incoming argument array before the wrapped function sees it; the overloads that
    /// take no parser pass x =&gt; x, which returns the same array.
    /// </summary>
    public delegate Array ArgumentParserFunction(Array input);

    /// <summary>
    /// Declares every registration operation abstract, so one object can be handed to code that
    /// expects any of the four registry interfaces and can also receive calls from the script side.
    /// </summary>
    public abstract class JSPromiseRegistry : PromiseFunctionRegistry, JsRegistryBase, PropertyRegistry, EventRegistry
    {
        public abstract void OnPromiseFunctionCalled(string functionName, string namespaceName, object arguments, object success, object failure);

        public abstract void Reset();

        public abstract void RegisterFunction(string functionName, string namespaceName, JSAPIFunction function);

        public abstract void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function);

        public abstract void RegisterFunction(string functionName, string namespaceName, Action<Array> function);

        public abstract void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformationFunction);

        public abstract void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function);

        public abstract void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType);

        public abstract void RegisterEvent(string eventName, string namespaceName);

        public abstract void RegisterPublicFunction(string functionName, string namespaceName, JSAPIFunction function);

        public abstract void RegisterPublicFunction(string functionName, string namespaceName, JSAPIResultFunction function);

        public abstract void RegisterPublicFunction(string functionName, string namespaceName, Action<Array> function);

        public abstract void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformationFunction);

        public abstract void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function);

        public abstract void RegisterPublicEvent(string eventName, string namespaceName);
    }

    /// <summary>
    /// Simple promise manager, which maintains a map of ALVATEC.promise namespace to
    /// the JSAPIPromiseFunction that implements that promise
    /// </summary>
    public class JSPromiseRegistryImpl : JSPromiseRegistry
    {
        /// <summary>
        /// Invoked with (function name, namespace name) right after a namespaced function is
        /// stored, and never when storing fails.
        /// </summary>
        private readonly Action<string, string> delegateRegisterFunction;

        /// <summary>
        /// Receives property registrations unchanged; nothing about the property is kept in this
        /// class.
        /// </summary>
        private readonly Action<string, string, PropertyAccessType> delegateRegisterProperty;

        private readonly Action<string, string> delegateRegisterEvent;

        /// <summary>
        /// Counterpart of delegateRegisterFunction for the public registration path; both paths
        /// store into the same jsFunctions table.
        /// </summary>
        private readonly Action<string, string> delegateRegisterPublicFunction;

        private readonly Action<string, string> delegateRegisterPublicEvent;

        /// <summary>
        /// Maps namespace name to function name to handler. Public and namespaced registrations
        /// share this table, so registering the same function name in the same namespace through
        /// both paths throws on the second Add.
        /// </summary>
        protected readonly Dictionary<string, Dictionary<string, JSAPIPromiseFunction>> jsFunctions;

        public JSPromiseRegistryImpl(
            Action<string, string> delegateRegisterFunction,
            Action<string, string, PropertyAccessType> delegateRegisterProperty,
            Action<string, string> delegateRegisterEvent,
            Action<string, string> delegateRegisterPublicFunction,
            Action<string, string> delegateRegisterPublicEvent)
        {
            jsFunctions = new Dictionary<string, Dictionary<string, JSAPIPromiseFunction>>();
            this.delegateRegisterFunction = delegateRegisterFunction;
            this.delegateRegisterProperty = delegateRegisterProperty;
            this.delegateRegisterEvent = delegateRegisterEvent;
            this.delegateRegisterPublicFunction = delegateRegisterPublicFunction;
            this.delegateRegisterPublicEvent = delegateRegisterPublicEvent;
        }

        /// <summary>
        /// Empties only the handler table. No callback is made, so names already passed to the
        /// constructor callbacks are not withdrawn, and properties and events are unaffected.
        /// </summary>
        public override void Reset()
        {
            jsFunctions.Clear();
        }

        public override void OnPromiseFunctionCalled(string functionName, string namespaceName, object arguments, object success, object failure)
        {
            // An unknown namespace or function name returns quietly: no handler runs and neither
            // success nor failure is called.
            if (!jsFunctions.ContainsKey(namespaceName))
            {
                return;
            }

            if (!jsFunctions[namespaceName].ContainsKey(functionName))
            {
                return;
            }

            // The as casts turn any argument of another type into null rather than throwing, so
            // the handler receives null for such arguments or callbacks.
            jsFunctions[namespaceName][functionName].Invoke(arguments as Array, success as IJavaScriptFunction, failure as IJavaScriptFunction);
        }

        public override void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformation)
        {
            // Builds the promise wrapper, then hands it to the private overload that stores it and
            // calls delegateRegisterFunction.
            RegisterFunction(functionName, namespaceName, GetAsyncPromiseFunction(function, argumentTransformation));
        }

        /// <summary>
        /// Here this function takes JSAPIFunction function, in order to gets an callback JSAPIPromiseFunction.
        /// It uses the identity argument transformation, because we expect the function parameter to accept the array of arguments as it is,
        /// and no argument transformation should be performed in that step.
        /// </summary>
        public override void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            RegisterAsyncFunction(functionName, namespaceName, function, x => x);
        }

        public override void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            // PromiseFunctionGenerator converts the function to the stored promise shape before
            // the shared storing step.
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction(function);

            RegisterFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        /// <summary>
        /// Returns an JSAPIPromiseFunction from a JSAPIFunction.
        /// JSAPIPromiseFunction is the real function used by the workstation, and takes 3 parameters: args, sucess callback and failure callback.
        /// JSAPIFunction just takes an result object and args.
        /// In this step we create an JSAPIPromiseFunction using the input JSAPIFunction, and transforming the arguments using the
        /// argumentTransformation function.
        /// </summary>
        private JSAPIPromiseFunction GetAsyncPromiseFunction(JSAPIFunction function, ArgumentParserFunction argumentTransformation)
        {
            var asyncPromiseFunction = PromiseFunctionGenerator.CreateAsyncPromiseFunction(function, argumentTransformation);

            // The wrapper calls the generated function and discards whatever it returns, which
            // gives it the JSAPIPromiseFunction signature the table requires.
            return (arguments, success, failure) => { asyncPromiseFunction(arguments, success, failure); };
        }

        /// <summary>
        /// Example: registering "open" in namespace "ns" on an empty table creates the "ns" inner
        /// dictionary, adds "open", then calls delegateRegisterFunction("open", "ns"). A second
        /// registration of "open" in "ns" makes Dictionary.Add throw ArgumentException before the
        /// callback runs, so the first handler stays and the callback is not called twice.
        /// </summary>
        private void RegisterFunction(string functionName, string namespaceName, JSAPIPromiseFunction callback)
        {
            if (!jsFunctions.ContainsKey(namespaceName))
            {
                jsFunctions.Add(namespaceName, new Dictionary<string, JSAPIPromiseFunction>());
            }
            jsFunctions[namespaceName].Add(functionName, callback);
            delegateRegisterFunction(functionName, namespaceName);
        }

        public override void RegisterFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction(function);

            RegisterFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        public override void RegisterFunction(string functionName, string namespaceName, Action<Array> function)
        {
            // The Action<Array> is wrapped as a JSAPIFunction whose result parameter is never
            // assigned, so the handler itself supplies no result value.
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction((Array arguments, ref object result) => { function(arguments); });

            RegisterFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        /// <summary>
        /// Only forwarded: OnPromiseFunctionCalled cannot find properties, and Reset leaves them
        /// alone.
        /// </summary>
        public override void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType)
        {
            delegateRegisterProperty(propertyName, namespaceName, propertyAccessType);
        }

        /// <summary>
        /// Events are forwarded the same way and are not recorded.
        /// </summary>
        public override void RegisterEvent(string eventName, string namespaceName)
        {
            delegateRegisterEvent(eventName, namespaceName);
        }

        public override void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformation)
        {
            // Same wrapping as the namespaced async path, but the result is stored and announced
            // through the public storing overload.
            RegisterPublicFunction(functionName, namespaceName, GetAsyncPromiseFunction(function, argumentTransformation));
        }

        public override void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            // Defaults to the identity transformation, which passes the argument array through
            // unchanged.
            RegisterAsyncPublicFunction(functionName, namespaceName, function, x => x);
        }

        public override void RegisterPublicFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction(function);

            RegisterPublicFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        /// <summary>
        /// Same steps as the private RegisterFunction overload, including the throw on a duplicate
        /// name, except that delegateRegisterPublicFunction is called instead.
        /// </summary>
        private void RegisterPublicFunction(string functionName, string namespaceName, JSAPIPromiseFunction callback)
        {
            if (!jsFunctions.ContainsKey(namespaceName))
            {
                jsFunctions.Add(namespaceName, new Dictionary<string, JSAPIPromiseFunction>());
            }

            jsFunctions[namespaceName].Add(functionName, callback);
            delegateRegisterPublicFunction(functionName, namespaceName);
        }

        public override void RegisterPublicFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction(function);

            RegisterPublicFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        public override void RegisterPublicFunction(string functionName, string namespaceName, Action<Array> function)
        {
            // As with the namespaced overload, the wrapper never sets the result parameter.
            var asyncPromiseFunction = PromiseFunctionGenerator.CreatePromiseFunction((Array arguments, ref object result) => { function(arguments); });

            RegisterPublicFunction(functionName, namespaceName, asyncPromiseFunction);
        }

        public override void RegisterPublicEvent(string eventName, string namespaceName)
        {
            delegateRegisterPublicEvent(eventName, namespaceName);
        }
    }
}
