/*
 * Publishes navigation state to the page in two ways: as read-only properties in the
 * PromisesBrowser namespace, and by calling any onNavStateChanged handler registered under
 * PromisesControllerEvents. Registration declares the property names and seeds them false. Each
 * later OnNavStateChanged builds a NavState, updates every property and then fires the handler.
 * NullNavStatePropertyNotary meets the same contract and does nothing.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser
{
    public abstract class NavStatePropertyNotary : PropertyNotary
    {
        public abstract void RegisterPropertiesWithRegistry(PropertyRegistry registry);
        public abstract void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry);
        public abstract void OnNavStateChanged(bool canGoBack, bool canGoForward, bool isDoneLoading);
    }

    public class NavStatePropertyNotaryImpl : NavStatePropertyNotary
    {
        private readonly PropertyManager propertyManager;
        private readonly JSEventCallbackRegistry jsEventCallbackRegistry;

        public NavStatePropertyNotaryImpl(
            PropertyManager manager,
            JSEventCallbackRegistry jsEventCallbackRegistry)
        {
            propertyManager = manager;
            this.jsEventCallbackRegistry = jsEventCallbackRegistry;
        }

        public override void OnNavStateChanged(bool canGoBack, bool canGoForward, bool isDoneLoading)
        {
            // Properties are updated before the handler runs, so a handler that reads them sees
            // the new values.
            NavState navState = new NavState(canGoBack, canGoForward, isDoneLoading);
            UpdatePropertyManager(navState);
            ExecuteJsEventHandler(navState);
        }

        private void UpdatePropertyManager(NavState navState)
        {
            foreach (var property in new NavStateEnumerator(navState))
            {
                propertyManager.Update(property.Key, JSNamespace.PromisesBrowser, property.Value);
            }
        }

        private void ExecuteJsEventHandler(NavState navState)
        {
            try
            {
                var jsEventHandler = jsEventCallbackRegistry.Get(JSEventNames.OnNavStateChanged, JSNamespace.PromisesControllerEvents);
                // Having no registered handler is a normal case and simply skips the notification.
                if (jsEventHandler == null)
                {
                    return;
                }
                var jsNavState = navState.ToJavaScriptObject();
                var jsArguments = new object[] { jsNavState };
                // The state is the single argument to AsyncExecute. Any exception from the lookup,
                // the conversion or the call is logged and not propagated, so a failing handler
                // cannot undo or interrupt the property update already done.
                jsEventHandler.AsyncExecute(jsArguments);
            }
            catch (System.Exception e)
            {
                Log.Error("Error executing FDS.promise.controller.events.onNavStateChanged", e);
            }
        }

        public override void RegisterPropertiesWithRegistry(PropertyRegistry registry)
        {
        }

        public override void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry)
        {
            // A default NavState is used only to enumerate the property names. Each name is
            // registered read-only and seeded with false, which matches the default flags.
            foreach (var property in new NavStateEnumerator(new NavState()))
            {
                registry.RegisterProperty(property.Key, JSNamespace.PromisesBrowser, BelreVo.Interop.BrowserMp.PropertyAccessType.kReadOnly);
                propertyManager.Update(property.Key, JSNamespace.PromisesBrowser, false);
            }
        }
    }

    public class NullNavStatePropertyNotary : NavStatePropertyNotary
    {
        public override void RegisterPropertiesWithRegistry(PropertyRegistry registry)
        {
        }

        public override void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry)
        {
        }

        public override void OnNavStateChanged(bool canGoBack, bool canGoForward, bool isDoneLoading)
        {
        }
    }
}
