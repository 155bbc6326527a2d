/*
 * Keeps a dictionary of Invalidatable<V> entries behind one ReaderWriterLockSlim. Lookups share a
 * read lock and changes take the exclusive write lock, each waiting at most the configured timeout
 * before throwing TimeoutException. Values pass through Util.DeepClone and With on their way into
 * and out of the dictionary. Writes never replace an entry whose IsValid() is true, so such an
 * entry must first be marked invalid through InvalidateEntries or deleted through RemoveFromCache.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
	public class ConcurrentCache<K, V> : IDisposable where V : class, new()
	{
		/// <summary>
		/// Built with the default policy, which forbids recursion: an action that calls back into
		/// another locking method of this cache throws LockRecursionException.
		/// </summary>
		private readonly ReaderWriterLockSlim _cacheLock = new ReaderWriterLockSlim();

		private readonly IDictionary<K, Invalidatable<V>> _cache = new Dictionary<K, Invalidatable<V>>();

		private volatile bool _isDisposed;

		/// <summary>
		/// Lock timeout in milliseconds, 3000 unless the int constructor sets it; -1 makes lock
		/// attempts wait forever.
		/// </summary>
		private readonly int _magicWaitNumberInMilliseconds = 3000;

		public ConcurrentCache(int MaxWaitTime)
		{
			_magicWaitNumberInMilliseconds = MaxWaitTime;
		}

		public ConcurrentCache()
		{
		}

		/// <summary>
		/// True only when the key is present and its validity equals valid; a missing key gives
		/// false for either value of valid.
		/// </summary>
		public bool KeyExists(K key, bool valid)
		{
			var res = false;
			
			GrabReadLockAndRunAction(
				() =>
					{
						Invalidatable<V> val;
						if (_cache.TryGetValue(key, out val))
						{
							res = val.IsValid() == valid;
						}
					});

			return res;
		}

		/// <summary>
		/// Keys that are missing or fail the validity filter are left out, so the result can hold
		/// fewer entries than keys were asked for.
		/// </summary>
		public IDictionary<K, Invalidatable<V>> ReadCache(
			IEnumerable<K> keys,
			CacheTypeEnum valid = CacheTypeEnum.Valid)
		{
			var resDic = new Dictionary<K, Invalidatable<V>>();
			GrabReadLockAndRunAction(
				() =>
					{
						foreach (var key in keys)
						{
							Invalidatable<V> value;
							if (_cache.TryGetValue(key, out value))
							{
								switch (valid)
								{
									case CacheTypeEnum.Valid:
										if (!value.IsValid())
										{
											continue;
										}

										resDic[key] = value.With(Util.DeepClone(value.Value));
										break;

									case CacheTypeEnum.Invalid:
										if (value.IsValid())
										{
											continue;
										}
										resDic[key] = value.With(Util.DeepClone(value.Value));
										break;

									case CacheTypeEnum.ValidAndInvalid:
										resDic[key] = value.With(Util.DeepClone(value.Value));
										break;
								}
							}
						}
					});
			return resDic;
		}

		/// <summary>
		/// On a miss or a validity mismatch the result is false and the out value is a fresh
		/// Invalidatable&lt;V&gt;.
		/// </summary>
		public bool TryGetFromCache(K key, out Invalidatable<V> value, bool valid)
		{
			var val = new Invalidatable<V>();
			value = new Invalidatable<V>();
			var res = false;

			GrabReadLockAndRunAction(
				() =>
					{
						if (_cache.TryGetValue(key, out val))
						{
							res = (valid == val.IsValid());
						}
					});
			if (res)
			{
				value = val.With(Util.DeepClone(val.Value));
			}
			return res;
		}

		public void WriteCache(IEnumerable<KeyValuePair<K, Invalidatable<V>>> keyValues)
		{
			GrabWriteLockAndRunAction(
				() =>
					{
						// The filter runs lazily inside the write lock, so a key repeated in
						// keyValues is skipped once an earlier copy in the same call has stored a
						// valid entry.
						foreach (var pair in keyValues.Where(kvp => !(_cache.TryGetValue(kvp.Key, out var _) && _cache.TryGetValue(kvp.Key, out var cachedValue) && cachedValue.IsValid())))
						{
							if (pair.Value != null)
							{
								_cache[pair.Key] = pair.Value.With(Util.DeepClone(pair.Value.Value));
							}
							else
							{
								// Pairs before the null one stay written, and the finally in
								// GrabWriteLockAndRunAction still releases the lock.
								throw new ArgumentNullException("Value");
							}
						}
					});
		}

		public bool TryWriteToCache(K key, Invalidatable<V> value)
		{
			if (null == value)
			{
				throw new ArgumentNullException("value");
			}
			var res = false;
			GrabWriteLockAndRunAction(
				() =>
					{
						Invalidatable<V> oldVal;
						res = (!_cache.TryGetValue(key, out oldVal)|| !oldVal.IsValid());
						if (res)
						{
							_cache[key] = value.With(Util.DeepClone(value.Value));
						}
					});
			return res;
		}

		public void RemoveFromCache(IEnumerable<K> keys)
		{
			GrabWriteLockAndRunAction(
				() =>
					{
						foreach (var key in keys)
						{
							_cache.Remove(key);
						}
					});
		}

		/// <summary>
		/// Returns only the entries that were valid and got marked invalid; absent keys and entries
		/// already invalid are not in the result.
		/// </summary>
		public IDictionary<K, Invalidatable<V>> InvalidateEntries(IEnumerable<K> keys)
		{
			IDictionary<K, Invalidatable<V>> res = new Dictionary<K, Invalidatable<V>>();
			GrabWriteLockAndRunAction(
				() =>
					{
						foreach (var key in keys)
						{
							Invalidatable<V> invalidatable;
							if (_cache.TryGetValue(key, out invalidatable))
							{
								if (invalidatable.IsValid())
								{
									_cache[key] = res[key] = invalidatable.With(Util.DeepClone(invalidatable.Value), false);
								}
							}
						}
					});
			return res;
		}

		/// <summary>
		/// Copies the keys into a list under the read lock, so callers can enumerate them without
		/// holding it.
		/// </summary>
		internal IEnumerable<K> DumpAllKeys()
		{
			var keys = new List<K>();
			GrabReadLockAndRunAction(
				() =>
					{
						foreach (var key in _cache.Keys)
						{
							keys.Add(key);
						}
					});
			return keys;
		}

		private void GrabReadLockAndRunAction(Action action)
		{
			if (!_cacheLock.TryEnterReadLock(_magicWaitNumberInMilliseconds))
			{
				throw new TimeoutException("Could not get reader lock for Cache");
			}

			try
			{
				action();
			}
			finally
			{
				_cacheLock.ExitReadLock();
			}
		}

		private void GrabWriteLockAndRunAction(Action action)
		{
			if (!_cacheLock.TryEnterWriteLock(_magicWaitNumberInMilliseconds))
			{
				throw new TimeoutException("Could not get writer lock for Cache");
			}

			try
			{
				action();
			}
			finally
			{
				_cacheLock.ExitWriteLock();
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// _isDisposed turns repeat calls into no-ops; the lock is disposed only when called with
		/// true.
		/// </summary>
		protected virtual void Dispose(bool isDisposing)
		{
			if (_isDisposed)
			{
				return;
			}
			if (isDisposing)
			{
				_cacheLock.Dispose();
			}
			_isDisposed = true;
		}
	}
}
