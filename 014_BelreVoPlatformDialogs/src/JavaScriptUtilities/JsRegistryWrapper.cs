/*
 * Scopes a browser JavaScript registry to one namespace, so functions, properties and events can
 * be registered by name alone. The factory takes the registry from a browser window's
 * jsPromiseRegistry and pairs it with the namespace given when the factory was built.
 */
namespace BelreVo.Platform.Dialogs.JavaScriptUtilities
{
    using BelreVo.Interop.BrowserMp;
    using BelreVo.Platform.Browser;
    using BelreVo.Platform.Browser.JavascriptRegistration;

    public class JsRegistryWrapper
    {
        private readonly JsRegistryBase _registry;

        private readonly string _namespace;

        public JsRegistryWrapper(JsRegistryBase registry, string jsNamespace)
        {
            this._registry = registry;
            this._namespace = jsNamespace;
        }

        /// <summary>
        /// Each Register method casts the stored registry to the matching registry type, so the
        /// object passed in must be of that type or the cast throws InvalidCastException.
        /// </summary>
        public void RegisterFunction(string functionName, JSAPIFunction function)
        {
            ((FunctionRegistry)this._registry).RegisterFunction(functionName, this._namespace, function);
        }

        /// <summary>
        /// Properties are registered as read-write unless another access type is passed.
        /// </summary>
        public void RegisterProperty(string propertyName, PropertyAccessType accessType = PropertyAccessType.READ_WRITE)
        {
            ((PropertyRegistry)this._registry).RegisterProperty(propertyName, this._namespace, accessType);
        }

        public void RegisterEvent(string propertyName)
        {
            ((EventRegistry)this._registry).RegisterEvent(propertyName, this._namespace);
        }
    }

    public class JsRegistryWrapperFactory
    {
        private readonly string _namespace;

        public JsRegistryWrapperFactory(string jsNamespace)
        {
            this._namespace = jsNamespace;
        }

        public JsRegistryWrapper Create(BelreVo.Platform.Browser.BrowserWindow window)
        {
            return new JsRegistryWrapper(window.jsPromiseRegistry, this._namespace);
        }
    }
}
