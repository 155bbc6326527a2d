/*
 * Binds a JSEventCallbackRegistry to one JavaScript namespace, so callers can look up a registered
 * event callback by its name alone.
 */
namespace BelreVo.Platform.Dialogs.JavaScriptUtilities
{
    using BelreVo.Interop.Browser;
    using BelreVo.Platform.Browser.JavascriptRegistration;

    public class EventCallbackRegistryWrapper
    {
        private readonly JSEventCallbackRegistry _eventRegistry;

        private readonly string _namespace;

        public EventCallbackRegistryWrapper(JSEventCallbackRegistry eventRegistry, string jsNamespace)
        {
            this._eventRegistry = eventRegistry;
            this._namespace = jsNamespace;
        }

        /// <summary>
        /// Returns whatever the registry holds for this name within this wrapper's namespace.
        /// </summary>
        public IJavaScriptFunction GetCallback(string eventName)
        {
            return this._eventRegistry.Get(eventName, this._namespace);
        }
    }
}
