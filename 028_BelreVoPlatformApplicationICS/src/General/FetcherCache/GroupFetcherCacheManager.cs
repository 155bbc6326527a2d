using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
	/// <summary>
	/// Batches fetches so each key is fetched by at most one caller at a time. Others wait on
	/// _keyFlightStatusLock until the fetcher pulses.
	/// </summary>
	public class GroupFetcherCacheManager<K, V> : FetcherCacheManager<K, V> where V : class, new()
	{
		private readonly object _keyFlightStatusLock = new object();

		private readonly HashSet<K> _queuedKeys = new HashSet<K>();

		private readonly HashSet<K> _keysInFlight = new HashSet<K>();

		public GroupFetcherCacheManager(IFetchDao<K, V> defaultDao)
			: base(defaultDao)
		{
		}

		public override void QueueFetchJobs(IEnumerable<K> keys, bool invalidateCache)
		{
			if (invalidateCache)
			{
				_cache.InvalidateEntries(keys);
			}
			lock (_keyFlightStatusLock)
			{
				// KeyExists takes the cache read lock while _keyFlightStatusLock is held. Keys
				// already valid or in flight are not queued.
				foreach (var key in keys.Where(k => !_keysInFlight.Contains(k) && !_cache.KeyExists(k, true)))
				{
					if (key == null)
					{
						throw new ArgumentNullException("key");
					}
					_queuedKeys.Add(key);
				}
			}
		}

		// Remember:
		// NEVER EVER EVER WAIT ON A FETCH
		// NEVER EVER EVER WAIT ON A FETCH
		// The order here is essential.
		// check if getting invalidation
		// create a new set of keys we need (all those not in cache but also some in flight ones)
		// if on that new set, do fetches, else skip the fetch part and ... 
		// Get a tuple of those that are in flight but not in our cache and those in cache
		// See if there are any in flight keys
		// rip through those and join them with the ones we are actually need to fetch
		// do fetches on that combined set
		// If an exception then mark those fetched entreis as being "done" but not in the cache
		// Whether exception or not then write those values to cache with the appropriate invalidation setting
		// Return results from cache for the entirety of what we are being asked for.
		public override IDictionary<K, V> GetData(IEnumerable<K> keys, bool invalidateCache)
		{
			return GetData(keys, invalidateCache, DefaultFetchDao);
		}

		public IDictionary<K, V> GetData(
			IEnumerable<K> keys,
			bool invalidateCache,
			IFetchDao<K, V> fetchDao)
		{
			// Duplicate keys collapse here.
			var keysSet = new HashSet<K>(keys);

			if (invalidateCache)
			{
				_cache.InvalidateEntries(keysSet);
			}

			// Snapshot taken before reading the cache, so a key finishing in between is still
			// treated as in flight and is waited for instead of fetched again.
			var keysInFlight = GetKeysInFlight();

			var cacheResults = _cache.ReadCache(keysSet, CacheTypeEnum.Valid);

			// New set of fetches:
			// We need to pick up those that are not in the cache by default
			// But those not in the cache may in fact be on the way
			// So we exclude the ones we are already picking up (i.e., InFlight)
			var possibleKeysNeedingFetch = new HashSet<K>(keysSet.Except(cacheResults.Keys).Except(keysInFlight));

			if (possibleKeysNeedingFetch.Any())
			{
				// Queued keys ride along with this fetch, but only the caller's own keys go into
				// its results.
				var queuedKeys = FlushQueuedKeyFetchJobs();
				var keysNeedingFetch = SetKeysInFlight(possibleKeysNeedingFetch)
					.Union(queuedKeys).ToList();

				IDictionary<K, Invalidatable<V>> newData = new Dictionary<K, Invalidatable<V>>();
				try
				{
					foreach (var pair in fetchDao.DoFetches(keysNeedingFetch))
					{
						newData[pair.Key] = new Invalidatable<V>(pair.Value, true);
					}
				}
				catch (Exception ex)
				{
					AtlasLogger.Error("Group Fetcher Cache Fetch failed", ex);
				}
				// Failed or missing keys get a default, invalid entry. Waiters then see an entry
				// and stop waiting instead of blocking forever.
				foreach (var key in keysNeedingFetch)
				{
					if (!newData.ContainsKey(key))
					{
						newData[key] = new Invalidatable<V>();
					}
				}

				_cache.WriteCache(newData);

				foreach (var kvp in newData.Where(n => possibleKeysNeedingFetch.Contains(n.Key)))
				{
					cacheResults.Add(kvp);
				}

				// Must follow WriteCache: waiters wake on the pulse and expect the entries to be
				// readable.
				RemoveInFlightStatus(keysNeedingFetch);
			}

			var remainingKeys = keysSet.Where(k => !cacheResults.ContainsKey(k)).ToList();
			if (remainingKeys.Any())
			{
				var waitResults = WaitOnMultipleInFlightFetches(remainingKeys);
				foreach (var kvp in waitResults)
				{
					cacheResults.Add(kvp);
				}
			}

			// Covers keys that another caller dropped from the cache in the meantime.
			foreach (var key in keysSet.Except(cacheResults.Keys))
			{
				cacheResults.Add(key, new Invalidatable<V>());
			}

			var unwrappedResults = new Dictionary<K, V>();
			foreach (var cr in cacheResults)
			{
				unwrappedResults[cr.Key] = cr.Value.Value;
			}
			return unwrappedResults;
		}

		// COMPASS-38 CreateMeric10 endpoint still is on the old grouphandler mechanics and this getData is needed to preserve those mechanics.
		public V GetData(K key, bool invalidateCache, IFetchDao<K,V> fetchDao)
		{
			if (key == null)
			{
				throw new ArgumentNullException("key");
			}
			// Indexing cannot fail, because GetData returns an entry for every requested key.
			return GetData(new List<K> {key}, invalidateCache, fetchDao)[key];
		}

		private IEnumerable<KeyValuePair<K, Invalidatable<V>>> WaitOnMultipleInFlightFetches(IEnumerable<K> keys)
		{
			lock (_keyFlightStatusLock)
			{
				var keysList = keys.ToList();
				var cacheResults = _cache.ReadCache(keysList, CacheTypeEnum.ValidAndInvalid);
				// Loops until every key has any cache entry. Monitor.Wait releases the lock so
				// RemoveInFlightStatus can pulse. A key that is never written keeps this waiting.
				while (cacheResults.Count != keysList.Count())
				{
					Monitor.Wait(_keyFlightStatusLock);
					var ld = keysList.Except(cacheResults.Keys);
					foreach (var kvp in _cache.ReadCache(ld, CacheTypeEnum.ValidAndInvalid))
					{
						cacheResults.Add(kvp);
					}
				}
				return cacheResults;
			}
		}

		private void RemoveInFlightStatus(IEnumerable<K> keys)
		{
			lock (_keyFlightStatusLock)
			{
				foreach (var key in keys)
				{
					_keysInFlight.Remove(key);
				}
				Monitor.PulseAll(_keyFlightStatusLock);
			}
		}

		private IEnumerable<K> FlushQueuedKeyFetchJobs()
		{
			lock (_keyFlightStatusLock)
			{
				var ret = new HashSet<K>(_queuedKeys);
				_keysInFlight.UnionWith(_queuedKeys);
				_queuedKeys.Clear();

				return ret;
			}
		}

		private IEnumerable<K> SetKeysInFlight(IEnumerable<K> keys)
		{
			var newKeys = new HashSet<K>();
			lock (_keyFlightStatusLock)
			{
				// Exclude keys that are considered in flight so we don't leave them more than once.
				foreach (var k in keys)
				{
					// Keys fetched now are no longer pending in the queue. Keys already in flight
					// are left to their current fetcher.
					_queuedKeys.Remove(k);
					if (_keysInFlight.Add(k))
					{
						newKeys.Add(k);
					}
				}
			}
			return newKeys;
		}

		private IEnumerable<K> GetKeysInFlight()
		{
			lock (_keyFlightStatusLock)
			{
				return new HashSet<K>(_keysInFlight);
			}
		}
	}
}
