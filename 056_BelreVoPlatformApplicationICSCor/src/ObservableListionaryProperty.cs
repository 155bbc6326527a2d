using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    ///   An observable implementation of a <see cref="IDictionary{TKey, TValue}" />.
    ///   This implementation is a combination of the properties of <see cref="List" />
    ///   and <see cref="Dictionary" />.
    /// </summary>
    public class ObservableListionaryProperty<K, V> : ObservableCollectionPropertyBase<KeyValuePair<K, V>>, IDictionary<K, V>, IList<KeyValuePair<K, V>>
    {
        // Keeping an internal dictionary...
        private IDictionary<K, V> _dictionary;

        /// <summary>
        ///   Initializes a new instance of the <see cref="ObservableListionaryProperty{K,V}" /> class.
        /// </summary>
        /// <param name="owner">The owner.</param>
        /// <param name="name">The name.</param>
        /// <param name="initialValue">The initial value.</param>
        protected internal ObservableListionaryProperty(string name, ObservableObject owner, IDictionary<K, V> initialValue)
            : base(name, owner, initialValue)
        {
            // Keeping an internal dictionary...
            _dictionary = initialValue != null ? new Dictionary<K, V>(initialValue) : new Dictionary<K, V>();
        }

        #region ICollection<KeyValuePairs<TKey, TValue>> Members

        /// <summary>
        ///   Adds the specified item.
        /// </summary>
        /// <param name="item">The item.</param>
        public void Add(KeyValuePair<K, V> item)
        {
            Contract.Ensures(Count >= Contract.OldValue(Count));

            // The dictionary is updated first so a duplicate key throws before the list changes,
            // keeping both views in step.
            _dictionary.Add(item.Key, item.Value);
            base.Add(item);
        }

        /// <summary>
        ///   Clears this instance.
        /// </summary>
        public void Clear()
        {
            Contract.Ensures(Count == 0);
            // Both views are emptied; clearing only one would leave lookups and the list out of
            // step.
            _dictionary.Clear();
            base.Clear();
        }

        /// <summary>
        ///   Gets a value indicating whether this instance is read only.
        /// </summary>
        /// <value><c>true</c> if this instance is read only; otherwise, <c>false</c>.</value>
        bool ICollection<KeyValuePair<K, V>>.IsReadOnly => false;

        #endregion

        #region IDictionary<KeyValuePairs<TKey,TValue>> Members

        /// <summary>
        ///   Determines whether this instance contains the object.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns><c>true</c> if [contains] [the specified key]; otherwise, <c>false</c>.</returns>
        public bool ContainsKey(K key)
        {
            Contract.Requires(!ReferenceEquals(key, null));
            
            var result = _dictionary.ContainsKey(key);
            // A found key implies at least one entry.
            Contract.Ensures(!Contract.Result<bool>() || Count > 0);
            return result;
        }

        /// <summary>
        ///   Adds an element with the provided key and value to this instance.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public void Add(K key, V value)
        {
            Contract.Requires(!ReferenceEquals(key, null));
            
            _dictionary.Add(key, value);
            base.Add(new KeyValuePair<K, V>(key, value));
        }

        /// <summary>
        ///   Removes the element with the key from this instance.
        /// </summary>
        /// <param name="key">The key.</param>
        public bool Remove(K key)
        {
            Contract.Requires(!ReferenceEquals(key, null));
            
            V existingValue;
            // The stored value is needed to rebuild the exact pair held in the list; an absent key
            // returns false and leaves both views untouched.
            if (!_dictionary.TryGetValue(key, out existingValue))
                return false;
            var result = _dictionary.Remove(key);
            // The list entry is removed by matching the whole pair, which is why the existing
            // value was looked up first.
            base.Remove(new KeyValuePair<K, V>(key, existingValue));
            return result;
        }

        /// <summary>
        ///   Tries the get value.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public bool TryGetValue(K key, out V value)
        {
            Contract.Requires(!ReferenceEquals(key, null));
            var originalKey = key;
            var result = _dictionary.TryGetValue(key, out value);
            // The result is checked against a second lookup by the same key, so both lookups must
            // agree.
            Contract.Ensures(result == ContainsKey(originalKey));
            return result;
        }

        /// <summary>
        ///   Gets or sets the <see cref="V" /> with the specified key.
        /// </summary>
        /// <param name="key">The key.</param>
        public V this[K key]
        {
            get
            {
                Contract.Requires(!ReferenceEquals(key, null));
                // A missing key throws from the dictionary indexer instead of returning a default
                // value.
                return _dictionary[key];
            }
            set
            {
                Contract.Requires(!ReferenceEquals(key, null));
                V existingValue;
                // An existing key is replaced rather than added, so setting the same key twice
                // yields one entry, not a duplicate-key failure.
                if (TryGetValue(key, out existingValue))
                {
                    var oldValue = new KeyValuePair<K, V>(key, existingValue);
                    // The list position is found by the old pair, so the entry is replaced in
                    // place and keeps its order; the dictionary is updated after the list.
                    Replace(IndexOf(oldValue), new KeyValuePair<K, V>(key, value));
                    _dictionary[key] = value;
                }
                else
                    Add(key, value);
            }
        }

        /// <summary>
        ///   Gets the keys.
        /// </summary>
        /// <value>The keys.</value>
        public ICollection<K> Keys
        {
            get
            {
                // Keys come from the dictionary, so their order may differ from the list order.
                var result = _dictionary.Keys;
                Contract.Ensures(result != null, "Contract.Result<ICollection<TKey>>() != null");
                return result;
            }
        }

        /// <summary>
        ///   Gets the values.
        /// </summary>
        /// <value>The values.</value>
        public ICollection<V> Values
        {
            get
            {
                // Values come from the dictionary, so their order may differ from the list order.
                var result = _dictionary.Values;
                Contract.Ensures(result != null, "Contract.Result<ICollection<TValue>>() != null");
                return result;
            }
        }

        #endregion

        #region IList<KeyValuePairs<TKey,TValue>> Members

        /// <summary>
        ///   Gets the count.
        /// </summary>
        int ICollection<KeyValuePair<K, V>>.Count
        {
            get
            {
                var result = Count;
                Contract.Ensures(result >= 0, "Contract.Result<int>() >= 0");
                return result;
            }
        }

        /// <summary>
        ///   Determines whether this instance contains the specified value.
        /// </summary>
        /// <param name="value">The value.</param>
        bool ICollection<KeyValuePair<K, V>>.Contains(KeyValuePair<K, V> value)
        {
            var result = Contains(value);
            Contract.Ensures(!Contract.Result<bool>() || Count > 0);
            return result;
        }

        /// <summary>
        ///   Copies to.
        /// </summary>
        /// <param name="array">The array.</param>
        /// <param name="arrayIndex">Index of the array.</param>
        void ICollection<KeyValuePair<K, V>>.CopyTo(KeyValuePair<K, V>[] array, int arrayIndex)
        {
            Contract.Requires(array != null);
            Contract.Requires(arrayIndex >= 0);
            // The destination must have room for every entry from arrayIndex onward; for example,
            // 3 entries at index 2 need an array of at least 5.
            Contract.Requires(arrayIndex <= array.Length - Count);
            
            CopyTo(array, arrayIndex);
        }

        /// <summary>
        ///   Indexes the of.
        /// </summary>
        /// <param name="value">The value.</param>
        int IList<KeyValuePair<K, V>>.IndexOf(KeyValuePair<K, V> value)
        {
            var result = IndexOf(value);
            // A result of -1 means the pair is absent; otherwise it is a valid list position below
            // Count.
            Contract.Ensures(result >= -1);
            Contract.Ensures(result < Count);
            return result;
        }

        KeyValuePair<K, V> IList<KeyValuePair<K, V>>.this[int index]
        {
            get { return base[index]; }
            set
            {
                _dictionary.Remove(base[index].Key);
                _dictionary.Add(value.Key, value.Value);
                Replace(index, value);
            }
        }

        void IList<KeyValuePair<K, V>>.Insert(int index, KeyValuePair<K, V> item)
        {
            _dictionary.Add(item.Key, item.Value);
            Insert(index, item);
        }

        void IList<KeyValuePair<K, V>>.RemoveAt(int index)
        {
            _dictionary.Remove(base[index].Key);
            RemoveAt(index);
        }

        bool ICollection<KeyValuePair<K, V>>.Remove(KeyValuePair<K, V> item)
        {
            return Contains(item) && Remove(item.Key);
        }

        #endregion
    }
}
