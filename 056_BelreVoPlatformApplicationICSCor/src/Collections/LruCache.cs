using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Core.Collections
{
	/// <summary>
	/// A Least-Recently Used (LRU) cache implementation which supports GET and ADD operations.
	/// When a value is added to a full cache, the least recently used entry is removed.  
	/// Operations are O(1).
	/// </summary>
	/// <typeparam name="TK">The key type.</typeparam>
	/// <typeparam name="TV">The value type.</typeparam>
	public sealed class LruCache<TK, TV>
	{
		/// <summary>
		/// Never negative; with zero the cache stays empty and Add returns false for new keys.
		/// </summary>
		private readonly int _capacity;
		/// <summary>
		/// Each key maps to its node in _lruList, so both structures must always hold the same
		/// entries.
		/// </summary>
		private readonly Dictionary<TK, LinkedListNode<KeyValuePair<TK, TV>>> _cacheMap;
		/// <summary>
		/// Ordered from least recently used at the front to most recently used at the back.
		/// </summary>
		private readonly LinkedList<KeyValuePair<TK, TV>> _lruList;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="capacity">The capacity of the cache.  Negative values are treated as zero.</param>
		/// <param name="equalityComparer">An optional equality comparer for the key type.</param>
		public LruCache(int capacity, IEqualityComparer<TK> equalityComparer = null)
		{
			_capacity = capacity < 0 ? 0 : capacity;
			_cacheMap = new Dictionary<TK, LinkedListNode<KeyValuePair<TK, TV>>>(_capacity, equalityComparer);
			_lruList = new LinkedList<KeyValuePair<TK, TV>>();
		}

		/// <summary>
		/// Gets the value in the cache associated with the key.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <returns></returns>
		public TV Get(TK key)
		{
			Contract.Requires(key != null);
			LinkedListNode<KeyValuePair<TK, TV>> node;
			if (_cacheMap.TryGetValue(key, out node))
			{
				TV value = node.Value.Value;
				// Moving the node to the back marks it as most recently used, so it will be
				// evicted last.
				_lruList.Remove(node);
				_lruList.AddLast(node);
				return value;
			}
			// A miss cannot be told apart from a stored default value by this return alone.
			return default(TV);
		}

		/// <summary>
		/// Adds the key-value pair to the cache.  If the key is already present it is removed first.
		/// Returns true if the key is successfully added to the cache.  Returns false if cannot be added.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="value">The value associated with the key.</param>
		/// <returns></returns>
		public bool Add(TK key, TV value)
		{
			Contract.Requires(key != null);
			Contract.Requires(value != null);

			// Remove existing item
			if (ContainsKey(key))
			{
				// Removing first means a replaced key moves to the back and never triggers an
				// eviction.
				Remove(key);
			}
			else if (_cacheMap.Count >= _capacity)
			{
				// Remove oldest item if not able to remove then return failure
				if (!RemoveFirst())
				{
					// Reached only when the cache is empty, that is with capacity zero.
					return false;
				}
			}

			// Insert new item
			var node = new LinkedListNode<KeyValuePair<TK, TV>>(new KeyValuePair<TK, TV>(key, value));
			_lruList.AddLast(node);
			// The map is updated last, after the node is in the list, keeping both collections the
			// same size.
			_cacheMap[key] = node;

			return true;
		}

		/// <summary>
		/// Whether the input key exists in the cache.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <returns></returns>
		public bool ContainsKey(TK key)
		{
			Contract.Requires(key != null);
			return _cacheMap.ContainsKey(key);
		}

		/// <summary>
		/// Removes the input key from the cache.  Returns true if found, false otherwise.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <returns></returns>
		public bool Remove(TK key)
		{
			Contract.Requires(key != null);
			LinkedListNode<KeyValuePair<TK, TV>> node;
			if (_cacheMap.TryGetValue(key, out node))
			{
				_lruList.Remove(node);
				// The list node is removed first so the map and list stay in step.
				return _cacheMap.Remove(key);
			}
			return false;
		}

		private bool RemoveFirst()
		{
			// The front of the list is the least recently used entry, so it is the one evicted.
			Contract.Requires(_lruList.Count == _cacheMap.Count);
			Contract.Ensures(_lruList.Count == _cacheMap.Count);
			if (_lruList.Count == 0)
			{
				return false;
			}
			LinkedListNode<KeyValuePair<TK, TV>> node = _lruList.First;
			_lruList.RemoveFirst();
			// Removing the key from the map keeps both collections the same size.
			bool ret = _cacheMap.Remove(node.Value.Key);

			return ret;
		}

		/// <summary>
		/// Gets the objects in the cache as a list, in the order of least recently to most recently used.  Operations are not al O(1).
		/// </summary>
		/// <returns></returns>
		public IEnumerable<TV> GetValues()
		{
			// Lazy view of the live list; adding or removing while it is enumerated makes
			// LinkedList throw, and reading does not update recency.
			return _lruList.Select(kvp => kvp.Value);
		}
	}
}
