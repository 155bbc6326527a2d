using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Reflection;

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// One property descriptor that the framework caches and that holds value-changed handlers:
    /// bindings to properties without change notification subscribe through such a descriptor,
    /// and each subscribed component stays referenced until it unsubscribes.
    /// </summary>
    public class ReflectPropertyDescriptorInfo
    {
        public ReflectPropertyDescriptorInfo(string typeName, string propertyName, int handlerCount)
        {
            TypeName = typeName;
            PropertyName = propertyName;
            HandlerCount = handlerCount;
        }

        public string TypeName { get; }

        public string PropertyName { get; }

        /// <summary>
        /// Number of components holding a value-changed handler on this descriptor.
        /// </summary>
        public int HandlerCount { get; }

        /// <summary>
        /// Reads the property descriptors cached by the type descriptor's reflection provider and
        /// lists those that hold value-changed handlers.
        /// </summary>
        public static ReadOnlyCollection<ReflectPropertyDescriptorInfo> GetReflectPropertyDescriptorInfo()
        {
            var result = new List<ReflectPropertyDescriptorInfo>();
            Type providerType = typeof(TypeDescriptor).Assembly.GetType("System.ComponentModel.ReflectTypeDescriptionProvider");
            FieldInfo cacheField = providerType?.GetField("_propertyCache", BindingFlags.NonPublic | BindingFlags.Static);
            FieldInfo handlersField = typeof(PropertyDescriptor).GetField("valueChangedHandlers", BindingFlags.NonPublic | BindingFlags.Instance);
            var cache = cacheField?.GetValue(null) as Hashtable;
            if (cache == null || handlersField == null)
            {
                return result.AsReadOnly();
            }

            lock (cache)
            {
                foreach (DictionaryEntry entry in cache)
                {
                    foreach (PropertyDescriptor descriptor in (PropertyDescriptor[])entry.Value)
                    {
                        var handlers = handlersField.GetValue(descriptor) as Hashtable;
                        if (handlers != null && handlers.Count > 0)
                        {
                            result.Add(new ReflectPropertyDescriptorInfo(((Type)entry.Key).FullName, descriptor.Name, handlers.Count));
                        }
                    }
                }
            }

            return result.AsReadOnly();
        }
    }
}
