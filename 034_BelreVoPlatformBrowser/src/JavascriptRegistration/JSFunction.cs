using BelreVo.Interop.Browser;
using BelreVo.Interop.BrowserMp;
using PropertyAccessType = BelreVo.Interop.BrowserMp.PropertyAccessType;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Synchronous form: the function writes its return value through the result reference.
    /// </summary>
    public delegate void JSAPIFunction(System.Array arguments, ref object result);

    /// <summary>
    /// This function takes as parameters the arguments to the function, and a callback to return
    /// the result of the function.
    /// </summary>
    /// <param name="arguments"></param>
    /// <param name="resultCallback"></param>
    public delegate void JSAPIResultFunction(System.Array arguments, IReturnValueCallback resultCallback);

    /// <summary>
    /// Registry for functions, it allows to register public functions and namespaced functions
    ///
    /// A namespaced function will be accessible by ALVATEC.myNamespace.function()
    /// A public function will be accessible by ALVATECPublic.myFunction()
    /// </summary>
    public interface FunctionRegistry
    {
        // functions
        void RegisterFunction(string functionName, string namespaceName, JSAPIFunction function);

        void RegisterFunction(string functionName, string namespaceName, System.Action<System.Array> function);

        // Public functions
        void RegisterPublicFunction(string functionName, string namespaceName, JSAPIFunction function);

        void RegisterPublicFunction(string functionName, string namespaceName, System.Action<System.Array> function);
    }

    /// <summary>
    /// Registry for promises. Keep in mind that functions are also registered in the promises namespaces
    /// Check out the browser API to understand this much better
    /// </summary>
    public interface PromiseFunctionRegistry : FunctionRegistry
    {
        void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformationFunction);

        void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function);

        void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function);

        void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function, ArgumentParserFunction argumentTransformationFunction);

        void RegisterAsyncPublicFunction(string functionName, string namespaceName, JSAPIFunction function);

        void RegisterPublicFunction(string functionName, string namespaceName, JSAPIResultFunction function);
    }

    /// <summary>
    /// Interface for registering events. Like <see cref="PromiseFunctionRegistry"/>, the same namespaceing
    /// concept applies to events. Promise events must be registered with a namespace providing they wish for
    /// the event to be available through ALVATEC.
    /// </summary>
    public interface EventRegistry
    {
        void RegisterEvent(string eventName, string namespaceName);

        void RegisterPublicEvent(string eventName, string namespaceName);
    }

    /// <summary>
    /// Interface for registering properties. Like <see cref="PromiseFunctionRegistry"/>, the same namespaceing
    /// concept applies to properties.
    /// </summary>
    public interface PropertyRegistry
    {
        void RegisterProperty(string propertyName, string namespaceName, PropertyAccessType propertyAccessType);
    }

    /// <summary>
    /// Notaries list their functions once, against whichever registry they are handed, for example
    /// JSPromiseRegistryImpl or TestFunctionRegistrar.
    /// </summary>
    public interface FunctionNotary
    {
        void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry);
    }

    public interface PromiseEventNotary
    {
        void RegisterEventsWithRegistry(EventRegistry registry);
    }

    public interface PromisePropertyNotary
    {
        void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry);
    }

    /// <summary>
    /// Has the same method signature as PromisePropertyNotary, so one class can implement both
    /// interfaces with a single method.
    /// </summary>
    public interface PropertyNotary
    {
        void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry);
    }

    public interface EventNotary
    {
        void RegisterPromiseEventsWithRegistry(EventRegistry registry);
    }
}
