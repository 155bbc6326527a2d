using EvtaTra.Utilities;
using System;
using System.Collections.Generic;

namespace SDMUtilities.Utilities
{
    public abstract class PropertyCache<T, TProperty> where T : class //where T must be a reference type because we're comparing to null. if T was a value type, then we wouldn't get null
    {
        protected readonly Dictionary<T, TProperty> CacheMapping = new Dictionary<T, TProperty>();

        protected abstract string PropertyName { get; }
        protected abstract TProperty GetPropertyValueImpl(T obj);

        /// <summary>
        /// A null key returns the default value without caching. The map is a plain Dictionary, so
        /// calls from several threads need outside locking.
        /// </summary>
        public TProperty GetPropertyValue(T key)
        {
            if (key == null)
            {
                return default(TProperty);
            }
            if (CacheMapping.ContainsKey(key))
            {
                return CacheMapping[key];
            }

            TProperty result = default(TProperty);
            try
            {
                // Add runs only after a successful lookup, so a failed lookup is not cached and is
                // tried again on the next call, returning the default value meanwhile.
                result = GetPropertyValueImpl(key);
                CacheMapping.Add(key, result);
            }
            catch (Exception ex)
            {
                Logger.LogDebug(string.Format("Failed to get property {0} from object of type {1}", PropertyName, typeof(T).Name), ex); // We don't want to invoke LogError since we're in a critical loop when this score gets called repeatedly
            }

            return result;
        }

        /// <summary>
        /// Cached values keep their keys alive; clear the cache when the underlying objects, such
        /// as a loaded document, are replaced.
        /// </summary>
        public void ClearCache()
        {
            try
            {
                CacheMapping.Clear();
            }
            catch (Exception ex)
            {
                Logger.LogError(string.Format("Failed to clear cache for property {0} of type {1}", PropertyName, typeof(T).Name), ex);
            }
        }
    }
}
