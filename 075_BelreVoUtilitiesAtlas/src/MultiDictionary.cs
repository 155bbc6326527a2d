using System;
using System.Collections;
using System.Collections.Generic;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Represents a collection where a key has zero or more values.
    /// </summary>
    /// <typeparam name="TKey">The key type.</typeparam>
    /// <typeparam name="TVal">The value type.</typeparam>
    public class MultiDictionary<TKey, TVal> : IEnumerable<KeyValuePair<TKey, IEnumerable<TVal>>>
    {
        private Dictionary<TKey, HashSet<TVal>> _map = new Dictionary<TKey, HashSet<TVal>>();

        /// <summary>
        /// Adds a key-value pair to the collection.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="val">The value.</param>
        /// <returns><c>true</c> if the value was added; <c>false</c> otherwise.</returns>
        public bool Add(TKey key, TVal val)
        {
            HashSet<TVal> vals;
            if (_map.TryGetValue(key, out vals))
            {
                return vals.Add(val);
            }

            _map.Add(key, new HashSet<TVal> { val });
            return true;
        }

        /// <summary>
        /// Gets an enumeration of all keys in the collection .
        /// </summary>
        /// <returns>An enumeration of all keys in the collection.</returns>
        public IEnumerable<TKey> Keys
        {
            get
            {
                return _map.Keys;
            }
        }

        /// <summary>
        /// Replaces all values associated with a specified key with another collection of values.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="values">The values to replace.</param>
        public void Replace(TKey key, IEnumerable<TVal> values)
        {
            _map[key] = new HashSet<TVal>(values);
        }

        /// <summary>
        /// Removes all keys and values from the collection.
        /// </summary>
        public void Clear()
        {
            _map.Clear();
        }

        /// <summary>
        /// Gets the number of keys in the collection.
        /// </summary>
        public int Count
        {
            get
            {
                return _map.Count;
            }
        }

        /// <summary>
        /// Removes a specified key and all of its values from the collection.
        /// </summary>
        /// <param name="key">The key to remove.</param>
        /// <returns><c>true</c> if the key was removed; <c>false</c> otherwise.</returns>
        public bool Remove(TKey key)
        {
            return _map.Remove(key);
        }

        /// <summary>
        /// Removes a specified value from the collection for a given key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="val">The value.</param>
        /// <returns><c>true</c> if the value was removed; <c>false</c> otherwise.</returns>
        public bool RemoveValue(TKey key, TVal val)
        {
            HashSet<TVal> vals;
            return _map.TryGetValue(key, out vals) && vals.Remove(val);
        }

        /// <summary>
        /// Checks whether the collection contains a given key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns><c>true</c> if the key exists in the collection; <c>false</c> otherwise.</returns>
        public bool Contains(TKey key)
        {
            return _map.ContainsKey(key);
        }

        /// <summary>
        /// Checks whether the collection contains a given value for a given key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="val">The value.</param>
        /// <returns><c>true</c> if the key exists in the collection; <c>false</c> otherwise.</returns>
        public bool Contains(TKey key, TVal val)
        {
            HashSet<TVal> vals;
            return _map.TryGetValue(key, out vals) && vals.Contains(val);
        }

        /// <summary>
        /// Gets an enumeration of key-value pairs from the collection.
        /// </summary>
        /// <returns>An enumeration of key-value pairs from the collection.</returns>
        public IEnumerator<KeyValuePair<TKey, IEnumerable<TVal>>> GetEnumerator()
        {
            foreach (var kv in _map)
            {
                IEnumerable<TVal> readOnlyValues = kv.Value;
                yield return new KeyValuePair<TKey, IEnumerable<TVal>>(kv.Key, readOnlyValues);
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Gets the collection of values for a given key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The collection of values for the given key.</returns>
        public IEnumerable<TVal> this[TKey key]
        {
            get
            {
                return _map[key];
            }
        }
    }
}
