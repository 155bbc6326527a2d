/*
 * Keeps key lookup in a hash dictionary and position order in a parallel key list. Every change
 * updates both, so they always hold the same keys. Key operations are hashed, while Remove and
 * IndexOfKey scan the list. The non-generic IDictionary and IOrderedDictionary views cast to the
 * generic types and forward to the same members.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// A dictionary that keeps its entries in the order they were added (or inserted), reachable both by
	/// key and by position.
	/// </summary>
	public class OrderedDictionary<TKey, TValue> : IOrderedDictionary<TKey, TValue>
	{
		private readonly Dictionary<TKey, TValue> _values;
		/// <summary>
		/// Position i holds the key of the i-th entry.
		/// </summary>
		private readonly List<TKey> _order = new List<TKey>();

		public OrderedDictionary() : this(null) { }

		public OrderedDictionary(IEqualityComparer<TKey> comparer)
		{
			_values = new Dictionary<TKey, TValue>(comparer ?? EqualityComparer<TKey>.Default);
		}

		public int Count => _order.Count;
		public bool IsReadOnly => false;
		public ICollection<TKey> Keys => _order.AsReadOnly();
		/// <summary>
		/// Keys is a read-only view over the live list, while Values is a copy taken at the time of
		/// the call.
		/// </summary>
		public ICollection<TValue> Values => _order.ConvertAll(k => _values[k]).AsReadOnly();

		public TValue this[TKey key]
		{
			get => _values[key];
			set
			{
				// A new key is appended at the end; an existing key keeps its position and only
				// its value changes.
				if (!_values.ContainsKey(key))
					_order.Add(key);
				_values[key] = value;
			}
		}

		public TValue this[int index]
		{
			get => _values[_order[index]];
			set => _values[_order[index]] = value;
		}

		public int Add(TKey key, TValue value)
		{
			// Dictionary.Add throws on a duplicate key before _order is touched, so the two stay
			// in step.
			_values.Add(key, value);
			_order.Add(key);
			return _order.Count - 1;
		}

		void IDictionary<TKey, TValue>.Add(TKey key, TValue value) => Add(key, value);

		public void Insert(int index, TKey key, TValue value)
		{
			// Index equal to Count is allowed and appends. For example, with 3 entries, index 3
			// adds a fourth.
			if (index < 0 || index > _order.Count)
				throw new ArgumentOutOfRangeException(nameof(index));
			_values.Add(key, value);
			_order.Insert(index, key);
		}

		public int IndexOfKey(TKey key)
		{
			// Returns early for absent keys, which avoids a full scan.
			if (!_values.ContainsKey(key))
				return -1;
			// Matches with the dictionary's comparer, so a case-insensitive comparer finds "a" at
			// the position of "A".
			var comparer = _values.Comparer;
			for (int i = 0; i < _order.Count; i++)
			{
				if (comparer.Equals(_order[i], key))
					return i;
			}
			return -1;
		}

		public bool ContainsKey(TKey key) => _values.ContainsKey(key);

		public bool TryGetValue(TKey key, out TValue value) => _values.TryGetValue(key, out value);

		public bool Remove(TKey key)
		{
			int index = IndexOfKey(key);
			if (index < 0)
				return false;
			RemoveAt(index);
			return true;
		}

		public void RemoveAt(int index)
		{
			// The key is read before removal because the dictionary entry is removed by key.
			TKey key = _order[index];
			_order.RemoveAt(index);
			_values.Remove(key);
		}

		public void Clear()
		{
			_order.Clear();
			_values.Clear();
		}

		public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
		{
			foreach (TKey key in _order)
				yield return new KeyValuePair<TKey, TValue>(key, _values[key]);
		}

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

		public void Add(KeyValuePair<TKey, TValue> item) => Add(item.Key, item.Value);

		public bool Contains(KeyValuePair<TKey, TValue> item)
			=> _values.TryGetValue(item.Key, out TValue value) && EqualityComparer<TValue>.Default.Equals(value, item.Value);

		public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex)
		{
			foreach (var pair in this)
				array[arrayIndex++] = pair;
		}

		/// <summary>
		/// Removes only when the stored value also equals the pair's value.
		/// </summary>
		public bool Remove(KeyValuePair<TKey, TValue> item) => Contains(item) && Remove(item.Key);

		// The non-generic views: keys and values must be of the dictionary's types.

		object IOrderedDictionary.this[int index]
		{
			get => this[index];
			set => this[index] = (TValue)value;
		}

		object IDictionary.this[object key]
		{
			// Unlike the generic indexer, this returns null for a missing key or a key of another
			// type.
			get => key is TKey k && _values.TryGetValue(k, out TValue v) ? (object)v : null;
			set => this[(TKey)key] = (TValue)value;
		}

		void IOrderedDictionary.Insert(int index, object key, object value) => Insert(index, (TKey)key, (TValue)value);

		IDictionaryEnumerator IOrderedDictionary.GetEnumerator() => ((IDictionary)this).GetEnumerator();

		IDictionaryEnumerator IDictionary.GetEnumerator()
		{
			// Copies the entries, so the enumerator is unaffected by later changes to the
			// dictionary.
			var list = new List<DictionaryEntry>();
			foreach (var pair in this)
				list.Add(new DictionaryEntry(pair.Key, pair.Value));
			return new EntryEnumerator(list);
		}

		bool IDictionary.IsFixedSize => false;
		ICollection IDictionary.Keys => _order.ToArray();
		ICollection IDictionary.Values => _order.ConvertAll(k => _values[k]).ToArray();
		void IDictionary.Add(object key, object value) => Add((TKey)key, (TValue)value);
		bool IDictionary.Contains(object key) => key is TKey k && _values.ContainsKey(k);
		void IDictionary.Remove(object key)
		{
			// A key of another type is ignored.
			if (key is TKey k)
				Remove(k);
		}

		bool ICollection.IsSynchronized => false;
		object ICollection.SyncRoot => this;
		void ICollection.CopyTo(Array array, int index)
		{
			foreach (var pair in this)
				array.SetValue(new DictionaryEntry(pair.Key, pair.Value), index++);
		}

		private sealed class EntryEnumerator : IDictionaryEnumerator
		{
			private readonly List<DictionaryEntry> _entries;
			/// <summary>
			/// Starts before the first entry; reading Entry before MoveNext throws.
			/// </summary>
			private int _position = -1;

			public EntryEnumerator(List<DictionaryEntry> entries) { _entries = entries; }

			public DictionaryEntry Entry => _entries[_position];
			public object Key => Entry.Key;
			public object Value => Entry.Value;
			public object Current => Entry;
			public bool MoveNext() => ++_position < _entries.Count;
			public void Reset() => _position = -1;
		}
	}
}
