/*
 * Keeps registered JavaScript property values per namespace and tells listeners when one changes.
 * Register creates or replaces an entry with a null value and raises PropertyChanged. Update
 * changes only registered entries and raises the event again. Get reads a value back, wrapping
 * plain objects for JavaScript on each read. Clear nulls only properties registered as
 * ClearAfterEveryRefresh and leaves other values and every registration in place.
 */
using BelreVo.Interop.Browser;
using BelreVo.Interop.BrowserMp;
using PropertyAccessType = BelreVo.Interop.BrowserMp.PropertyAccessType;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    public delegate void JavaScriptPropertyChangedEvent(string propertyName, string namespaceName);

    /// <summary>
    /// Holds the values of registered properties, grouped by namespace.
    /// </summary>
    public interface PropertyManager
    {
        object Get(string propertyName, string namespaceName);

        void Register(string propertyName, string namespaceName, PropertyAccessType propertyAccessType);

        void Update(string propertyName, string namespaceName, object value);

        void Clear();

        event JavaScriptPropertyChangedEvent PropertyChanged;
    }

    public class PropertyManagerImpl : PropertyManager
    {
        private readonly Dictionary<string, Dictionary<string, Property>> namespaceToPropertiesMap =
            new Dictionary<string, Dictionary<string, Property>>();


        public object Get(string propertyName, string namespaceName)
        {
            try
            {
                // A missing namespace and a missing property both raise KeyNotFoundException, and
                // both give null.
                return namespaceToPropertiesMap[namespaceName][propertyName].PropertyValue;
            }
            catch (KeyNotFoundException)
            {
                return null;
            }
        }

        public void Register(string propertyName, string namespaceName, PropertyAccessType propertyAccessType)
        {
            if (!namespaceToPropertiesMap.ContainsKey(namespaceName))
            {
                namespaceToPropertiesMap.Add(namespaceName, new Dictionary<string, Property>());
            }

            // Assigning through the indexer means that registering an existing name again replaces
            // the entry, drops its value, and still raises PropertyChanged.
            namespaceToPropertiesMap[namespaceName][propertyName] = new Property
            {
                PropertyValue = null,
                PropertyAccessType = propertyAccessType
            };
            RaisePropertyChanged(propertyName, namespaceName);
        }

        private void RaisePropertyChanged(string propertyName, string namespaceName)
        {
            // PropertyChanged starts with an empty handler, so subscribers are optional.
            PropertyChanged?.Invoke(propertyName, namespaceName);
        }

        public void Update(string propertyName, string namespaceName, object value)
        {
            // Both levels must exist; otherwise the value is discarded with an error log and no
            // event is raised.
            if (namespaceToPropertiesMap.ContainsKey(namespaceName) &&
                namespaceToPropertiesMap[namespaceName].ContainsKey(propertyName))
            {
                namespaceToPropertiesMap[namespaceName][propertyName].PropertyValue = value;
                RaisePropertyChanged(propertyName, namespaceName);
            }
            else
            {
                Log.Error("Trying to modify property that has not be registered");
            }
        }

        public void Clear()
        {
            foreach (var namespaceToPropertiesPair in namespaceToPropertiesMap)
            {
                var properties = namespaceToPropertiesPair.Value;
                // Properties of any other access type keep their values, and no PropertyChanged
                // event is raised for the ones cleared.
                foreach (var property in
                    properties
                        .Where(pair =>
                            pair.Value.PropertyAccessType == PropertyAccessType.ClearAfterEveryRefresh)
                        .ToList())
                {
                    property.Value.PropertyValue = null;
                }
            }
        }

        /// <summary>
        /// Informs listeners that a certain property has been updated
        /// </summary>
        public event JavaScriptPropertyChangedEvent PropertyChanged = (t, x) => { };

        private class Property
        {
            private object propertyValue;

            public object PropertyValue
            {
                get
                {
                    // JavaScript objects and functions are returned as stored. Any other value,
                    // null included, goes through JavaScriptObjectBuilder.FromObject on every
                    // read, so the conversion is not cached.
                    if (propertyValue is IJavaScriptObject javaScriptObject)
                    {
                        return javaScriptObject;
                    }
                    else if (propertyValue is IJavaScriptFunction javaScriptFunction)
                    {
                        return javaScriptFunction;
                    }
                    else
                    {
                        return JavaScriptObjectBuilder.FromObject(propertyValue);
                    }
                }
                // The setter stores the raw value; conversion happens only in the getter.
                set => propertyValue = value;
            }

            public PropertyAccessType PropertyAccessType { get; set; }
        }
    }
}
