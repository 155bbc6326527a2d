/*
 * Exposes host application settings to JavaScript as properties and change events.
 * HostSettingsFactory wraps the supplied INotifyPropertyChanged object in a
 * HostSettingsPropertyMapper, or wraps a placeholder with no properties when none is given. The
 * mapper finds settings by reflecting over the object's public instance properties.
 * HostSettingsDispatcher registers one read-write property and one event for each setting name and
 * seeds each property with its current value. It then relays every change notification from the
 * mapper: the property manager gets the new value, and the matching JavaScript callback, if one is
 * found, is run asynchronously with it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Interop.BrowserMp;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// A class that return a list of members that are exported to Promises
    /// </summary>
    public static class HostSettingsPropertyNames
    {
        public static readonly string TimeZoneInfo = "TimeZoneInfo";
        public static readonly string TimeZone = "TimeZone";
        public static readonly string UsingLocalTimeZone = "UsingLocalTimeZone";
        public static readonly string BritishCurrencyUnit = "BritishCurrencyUnit";
        public static readonly string UsingExchangeTime = "UsingExchangeTime";
        public static readonly string HomeExchange = "HomeExchange";
        public static readonly string UpColor = "UpColor";
        public static readonly string DownColor = "DownColor";
        public static readonly string FlashUptickColor = "FlashUptickColor";
        public static readonly string FlashDowntickColor = "FlashDowntickColor";
        public static readonly string TypeAheadPrimaryOnly = "TypeAheadPrimaryOnly";
        public static readonly string DateFormat = "DateFormat";
    }

    /// <summary>
    /// Represents a fake host application setting that has no value and does not change.
    /// Due to a bug, we will insert it when we don't have a real settings object.
    /// </summary>
    public class NullHostApplicationSettings : INotifyPropertyChanged
    {
        /// <summary>
        /// Starts with an empty handler so it can be raised without a null check; nothing in this
        /// class raises it.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (s, p) => { };

        public NullHostApplicationSettings() { }
    }

    /// <summary>
    /// Creates a HostSettings using the passed in host application settings
    /// </summary>
    public class HostSettingsFactory
    {
        private INotifyPropertyChanged hostApplicationSettings;

        public HostSettingsFactory(INotifyPropertyChanged hostApplicationSettings)
        {
            this.hostApplicationSettings = hostApplicationSettings;
        }

        public HostSettings Create()
        {
            // if hostApplicationSettings is null, then the component was created before a PromisesMsg was sent from the controller
            // we've decided to allow this, but don't want to risk any crashing.  So we'll give a dummy INotifyPropertyChanged in that
            // case.
            if (this.hostApplicationSettings == null)
            {
                // The placeholder has no public instance properties, so this mapper reports no
                // setting names and nothing is registered or notified.
                return new HostSettingsPropertyMapper(new NullHostApplicationSettings());
            }
            else
            {
                // Each call builds a new mapper that subscribes to the same settings object.
                return new HostSettingsPropertyMapper(this.hostApplicationSettings);
            }
        }
    }

    /// <summary>
    /// Adapts the HostSettings to JS Property and Event registries
    /// </summary>
    public class HostSettingsDispatcher : PropertyNotary, EventNotary
    {
        private PropertyManager propertyManager;
        private JSEventCallbackRegistry jsEventCallbackRegistry;

        private HostSettings hostSettings;

        public delegate void RegisterFunctionCallback(string functionName, string namespaceName, JSAPIFunction callback);
        public delegate void RegisterPropertyCallback(string propertyName, string propertyNamespace, PropertyAccessType propertyAccessType);

        public HostSettingsDispatcher(
            HostSettings hostApplicationSettings,
            PropertyManager propertyManager,
            JSEventCallbackRegistry jsEventCallbackRegistry)
        {
            if(hostApplicationSettings == null || propertyManager == null || jsEventCallbackRegistry == null)
            {
                throw new ArgumentNullException("All arguments must be non-null");
            }

            this.propertyManager = propertyManager;
            this.jsEventCallbackRegistry = jsEventCallbackRegistry;

            this.hostSettings = hostApplicationSettings;
            // Subscribed once at construction; from then on every change raised by the settings is
            // pushed to JavaScript through PropertyChanged below.
            this.hostSettings.PropertyChanged += (sender, args) => { this.PropertyChanged(args.PropertyName); };
        }

        public void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry)
        {
            foreach (string hostApplicationSetting in this.hostSettings.GetPropertyNames())
            {
                // Each setting is registered under its own name in the host settings namespace and
                // immediately given its current value, so JavaScript can read it before any change
                // is raised.
                registry.RegisterProperty(hostApplicationSetting, JSNamespace.PromisesHostSettings, PropertyAccessType.READ_WRITE);

                var propertyValue = this.hostSettings.GetProperty(hostApplicationSetting);
                this.propertyManager.Update(hostApplicationSetting, JSNamespace.PromisesHostSettings, propertyValue);
            }
        }

        public void RegisterPromiseEventsWithRegistry(EventRegistry registry)
        {
            foreach (string hostApplicationSetting in this.hostSettings.GetPropertyNames())
            {
                // Uses the formatter's event name for the setting, the same name
                // UpdateAndNotifyOfPropertyChanged looks up when a change arrives. Both places
                // must keep calling the same formatter or callbacks are never found.
                string eventName =
                    JavaScriptPropertyNameFormatter.GetFormattedPropertyEventName(hostApplicationSetting);

                // This call will fail if there was an registry event with this name
                registry.RegisterEvent(eventName, JSNamespace.PromisesHostSettingsEvents);
            }
        }

        private void PropertyChanged(string hostSettingPropertyName)
        {
            // This means 'all' properties were changed
            if (string.Empty == hostSettingPropertyName)
            {
                // Only the empty string takes this branch, which refreshes every name the mapper
                // reports. Any other name goes to the single-property path below.
                AllPropertiesChanged();
                return;
            }

            UpdateAndNotifyOfPropertyChanged(hostSettingPropertyName);
        }

        private void AllPropertiesChanged()
        {
            foreach (string propertyName in this.hostSettings.GetPropertyNames())
            {
                UpdateAndNotifyOfPropertyChanged(propertyName);
            }
        }

        private void InvokeEventHelper(string eventNamespace, string propertyEventName, object propertyValue)
        {
            // The callback is looked up at each change, not cached, so one registered after the
            // properties were set up still receives later changes.
            var callback = this.jsEventCallbackRegistry.Get(propertyEventName, eventNamespace);

            // It's valid to not be able to find the callback
            if (callback == null)
            {
                return;
            }

            // Conversion happens outside the try. Exceptions from starting the asynchronous call
            // are logged and not rethrown, so one failing callback does not stop the loop in
            // AllPropertiesChanged.
            var jsValue = JavaScriptObjectBuilder.FromObject(propertyValue);
            try
            {
                callback.AsyncExecute(new[] { jsValue });
            }
            catch (Exception e)
            {
                Log.Error("Exception while executing IJavaScriptFunction function.", e);
            }
        }

        private void UpdateAndNotifyOfPropertyChanged(string hostSettingPropertyName)
        {
            object propertyValue = null;
            // An unknown name is logged and dropped before anything is updated, so neither the
            // property manager nor any callback sees it. With the placeholder settings, every
            // non-empty name ends here.
            try
            {
                propertyValue = this.hostSettings.GetProperty(hostSettingPropertyName);
            }
            catch(PropertyNotFoundException e)
            {
                Log.Error("Exception occurred while getting the HostApplicationSetting: " + hostSettingPropertyName, e);
                return;
            }
            string formattedPropertyName =
                JavaScriptPropertyNameFormatter.GetFormattedPropertyName(hostSettingPropertyName);

            string formattedEventName =
                JavaScriptPropertyNameFormatter.GetFormattedPropertyEventName(hostSettingPropertyName);

            // Keyed by the raw setting name, matching RegisterPromisePropertiesWithRegistry. The
            // property manager is updated before the event callback runs.
            this.propertyManager.Update(
                hostSettingPropertyName,
                JSNamespace.PromisesHostSettings,
                propertyValue);

            InvokeEventHelper(
                JSNamespace.PromisesHostSettingsEvents,
                formattedEventName,
                propertyValue);
        }
    }

    /// <summary>
    /// This class encapsulates HostSettings and provides Property Access and enumeration.
    /// </summary>
    public class HostSettingsPropertyMapper : HostSettings, INotifyPropertyChanged
    {
        private INotifyPropertyChanged hostApplicationSettings;

        private Dictionary<string, PropertyInfo> propertyGetters;

        public event PropertyChangedEventHandler PropertyChanged = (s, p) => { };

        public HostSettingsPropertyMapper(INotifyPropertyChanged settings)
        {
            this.hostApplicationSettings = settings;
            // Changes are forwarded with the original sender, so listeners see the settings object
            // as the source rather than this mapper.
            this.hostApplicationSettings.PropertyChanged += OnPropertyChanged;

            // Reflection runs once, against the runtime type of the wrapped object, so the set of
            // names stays fixed for this mapper's lifetime.
            var propertyInfo = settings.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);
            this.propertyGetters = propertyInfo.ToDictionary(property => property.Name, property => property);
        }

        public object GetProperty(string propertyName)
        {
            if (!this.ContainsProperty(propertyName))
            {
                // Names are matched exactly, including case, against the reflected property names.
                throw new PropertyNotFoundException(propertyName + " was not found in the host settings");
            }

            // The getter is invoked on each call, so the value reflects the settings object now
            // rather than at construction.
            return this.propertyGetters[propertyName].GetGetMethod().Invoke(this.hostApplicationSettings, null);
        }

        public bool ContainsProperty(string propertyName)
        {
            return this.propertyGetters.ContainsKey(propertyName);
        }

        public List<string> GetPropertyNames()
        {
            // Returns a new list each call, so callers can modify it without affecting the mapper.
            return this.propertyGetters.Keys.ToList();
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs eventArgs)
        {
            this.PropertyChanged(sender, eventArgs);
        }
    }
}
