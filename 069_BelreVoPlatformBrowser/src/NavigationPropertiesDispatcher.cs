/*
 * Mirrors navigation settings into read-only script properties and a script event. At registration
 * it declares IsLocked, NavigationEnabled and NavigationMatchAll under PromisesController and
 * pushes their current values. It also declares onLockedChanged under PromisesControllerEvents.
 * From construction on, it listens to the properties object: enable and match-all changes update
 * their script property, and a lock change updates IsLocked and then fires any registered script
 * callback.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Browser {
    public class NavigationPropertiesDispatcher : PropertyNotary, EventNotary {
        private static readonly string IsLockedName = "IsLocked";
        private static readonly string NavigationEnabled = "NavigationEnabled";
        private static readonly string NavigationMatchAll = "NavigationMatchAll";
        private static readonly string OnLockedChangedName = "onLockedChanged";

        public NavigationPropertiesDispatcher(
            JSEventCallbackRegistry jsEventCallbackRegistry,
            PropertyManager propertyManager,
            NavigationProperties navigationProperties
        ) {
            this.jsEventCallbackRegistry = jsEventCallbackRegistry;
            this.propertyManager = propertyManager;
            this.navigationProperties = navigationProperties;
            // Subscribes at construction, so changes are forwarded even before the Register
            // methods run.
            this.navigationProperties.PropertyChanged += PropertyChanged;
            this.navigationProperties.OnLockedChanged += OnLockedChanged;
        }

        private void UpdateProperty(string name, object value) {
            propertyManager.Update(name, JSNamespace.PromisesController, value);
        }

        private void PropertyChanged(Object sender, PropertyChangedEventArgs e) {
            // The case labels must match the names NavigationPropertiesWrapper raises. Any other
            // property name is ignored.
            switch (e.PropertyName) {
                case "NavigationEnabled":
                    UpdateProperty(NavigationEnabled, navigationProperties.IsNavigationEnabled);
                    break;
                case "NavigationMatchAll":
                    UpdateProperty(NavigationMatchAll, navigationProperties.NavigationMatchAll);
                    break;
            }
        }

        /// <summary>
        /// Does nothing when no script callback is registered for the event. A callback failure is
        /// logged and not passed to whoever changed the lock.
        /// </summary>
        private void InvokeEventHelper(string eventNamespace, string propertyEventName, object propertyValue) {
            var callback = this.jsEventCallbackRegistry.Get(propertyEventName, eventNamespace);
            if (callback == null)
                return;

            try { callback.AsyncExecute(new object[] { propertyValue }); }
            catch (Exception e) {
                Log.Error("Exception while executing IJavaScriptFunction function.", e);
            }
        }

        private void OnLockedChanged() {
            // IsLocked is updated before the callback is started, so the stored property already
            // holds the new value when the event is fired.
            this.UpdateProperty(IsLockedName, this.navigationProperties.IsLocked);
            this.InvokeEventHelper(JSNamespace.PromisesControllerEvents, NavigationPropertiesDispatcher.OnLockedChangedName, this.navigationProperties.IsLocked);
        }

        // PropertyNotary Implementation
        public void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry) {
            // All three are read-only to scripts. They change only through the handlers in
            // NavigationFunctions or the lock events.
            registry.RegisterProperty(IsLockedName, JSNamespace.PromisesController, BelreVo.Interop.BrowserMp.PropertyAccessType.PROPERTY_ACCESS_READ_ONLY);
            registry.RegisterProperty(NavigationEnabled, JSNamespace.PromisesController, BelreVo.Interop.BrowserMp.PropertyAccessType.PROPERTY_ACCESS_READ_ONLY);
            registry.RegisterProperty(NavigationMatchAll, JSNamespace.PromisesController, BelreVo.Interop.BrowserMp.PropertyAccessType.PROPERTY_ACCESS_READ_ONLY);
            // Pushes the current values right away so scripts see them before any change event
            // arrives.
            this.propertyManager.Update(IsLockedName, JSNamespace.PromisesController, this.navigationProperties.IsLocked);
            this.propertyManager.Update(NavigationEnabled, JSNamespace.PromisesController, this.navigationProperties.IsNavigationEnabled);
            this.propertyManager.Update(NavigationMatchAll, JSNamespace.PromisesController, this.navigationProperties.NavigationMatchAll);
        }

        public void RegisterPromiseEventsWithRegistry(EventRegistry registry) {
            registry.RegisterEvent(OnLockedChangedName, JSNamespace.PromisesControllerEvents);
        }

        private NavigationProperties navigationProperties;
        private JSEventCallbackRegistry jsEventCallbackRegistry;
        private PropertyManager propertyManager;
    }
}
