using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// A class for caching FQL responses.
    /// </summary>
    public class DataCache
    {
        /// <summary>
        /// The default max cache time (if not reset by IQM) 15 minutes.
        /// </summary>
        public const int DEFAULT_MAX_CACHE_TIME = 900;

        /// <summary>
        /// The default cache size.
        /// </summary>
        public const int DEFAULT_MAX_SIZE = 10485760;

        /// <summary>
        /// The cache size environment variable.
        /// </summary>
        public const string MAX_SIZE_ENV_VAR = "ICS_MAX_CACHE_SIZE";

        /// <summary>
        /// The absolute max cache time.
        /// </summary>
        private static readonly TimeSpan AbsoluteMaxCacheTime = TimeSpan.FromHours(8);

        /// <summary>
        /// The cache object containg the cached requests. Remember to lock before reading or writing to
        /// either the cache or the requestsByExpiration objects.
        /// </summary>
        private CacheStore _cache = new CacheStore();

        /// <summary>
        /// The lock object.
        /// </summary>
        private static object _cacheLock = new Object();

        /// <summary>
        /// This is a sorted list of the key entries by expiration time. It is quicker then iterating through the core
        /// cache each time we need to remove expiring entries.
        /// </summary>
        private MultiDictionary<DateTime, CacheKey> _requestsByExpiration = new MultiDictionary<DateTime, CacheKey>();

        /// <summary>
        /// Stored in bytes; MaxSize reads and writes megabytes. The default 10485760 is 10 MB, so
        /// the getter returns 10.
        /// </summary>
        private int _maxSize = DEFAULT_MAX_SIZE;

        /// <summary>
        /// Upper bound on any entry's lifetime. An entry's effective lifetime is the smaller of its
        /// own CacheDuration and this value.
        /// </summary>
        private TimeSpan _maxLife = TimeSpan.FromSeconds(DEFAULT_MAX_CACHE_TIME);

        /// <summary>
        /// Gets the current cache size.
        /// </summary>
        /// <value>The current size.</value>
        public int CurrentSize
        {
            get { return _cache.CurrentSize; }
        }

        /// <summary>
        /// Sets the maximum cache size in megabytes.
        /// </summary>
        /// <value>The max size.</value>
        public int MaxSize
        {
            // Integer division truncates, so a byte limit below 1 MB reads back as 0.
            get { return _maxSize / 1024 / 1024; }
            set
            {
                lock (_cacheLock)
                {
                    // Megabytes to bytes in int arithmetic. Values above 2047 exceed int range.
                    var maxSizeInBytes = value*1024*1024;
                    // Shrinking happens before _maxSize is replaced, so a larger limit never
                    // evicts anything.
                    if (_cache.CurrentSize > maxSizeInBytes)
                        ShrinkCache (maxSizeInBytes);

                    _maxSize = maxSizeInBytes;
                }
            }
        }

        /// <summary>
        /// Sets the max time allowed for an entry in the cache. This is capped at 8 hours.
        /// </summary>
        /// <value>The max life.</value>
        public TimeSpan MaxLife
        {
            get { return _maxLife; }
            set
            {
                lock(_cacheLock)
                {
                    // Caps the lifetime at AbsoluteMaxCacheTime, 8 hours. A request for 10 hours
                    // is stored as 8.
                    var newMaxLife = value <= AbsoluteMaxCacheTime ? value : AbsoluteMaxCacheTime;

                    // A longer life needs no rebuild. Existing expiration keys were computed with
                    // the old, shorter cap, so they expire early rather than late. A shorter life
                    // must rebuild them, or entries would outlive the new cap.
                    if (_maxLife > newMaxLife) //Only update this if the cache time was reduced, otherwise it will get updated later
                        UpdateExpirationTimes(newMaxLife);
                    _maxLife = newMaxLife;
                }
            }
        }

        /// <summary>
        /// Updates the expiration times in the cache. This should only be called if the new maximum life time is
        /// shorter then any one of the survived requests.
        /// </summary>
        /// <param name="newMaxLife">The new maximum life time.</param>
        private void UpdateExpirationTimes(TimeSpan newMaxLife)
        {
            // Keys are collected first because the dictionary cannot be modified while it is being
            // enumerated.
            var itemsToDelete = new List<CacheKey>();

            // The expiration index is rebuilt from scratch. Every surviving entry gets a new key
            // computed with newMaxLife.
            _requestsByExpiration.Clear();

            var utcNow = DateTime.UtcNow;
            foreach (var requestAndTime in _cache)
            {
                var timeCached = requestAndTime.Value.TimeCached;
                // For example, cached at 10:00 with a 30-minute duration and a new max life of 10
                // minutes, the entry expires at 10:10.
                var expirationTime = timeCached + Min(requestAndTime.Key.Request.CacheDuration, newMaxLife);
                if (expirationTime > utcNow)
                {
                    _requestsByExpiration.Add (expirationTime, requestAndTime.Key);
                }
                else
                {
                    itemsToDelete.Add (requestAndTime.Key);
                }
            }

            foreach (var itemToDelete in itemsToDelete)
            {
                _cache.Remove (itemToDelete);
            }
        }

        /// <summary>
        /// Shrinks the cache to be no larger then the maximum. Removes items from the cache in order of expiration and
        /// from largest to smallest.
        /// </summary>
        /// <param name="max">The maximum size that the cache can be after being shrunk.</param>
        private void ShrinkCache(int max)
        {
            // The expiration times are copied and sorted so the loops can walk them oldest first
            // while removing entries from the index.
            var timeToRemove = new List<DateTime> (_requestsByExpiration.Keys);
            timeToRemove.Sort();
            // First remove anything that is expired. This will quickly remove old entries in the cache.
            var count = 0;
            var current = DateTime.UtcNow;
            // Phase one drops every entry whose expiration has already passed, whatever the size
            // target. This runs even if it frees more than needed.
            while (count < timeToRemove.Count && timeToRemove[count] <= current)
            {
                // The index can hold keys whose cache entry was already replaced or removed, so
                // each lookup is guarded.
                foreach (var cacheKeyName in _requestsByExpiration[timeToRemove[count]])
                {
                    CacheValue res;
                    if (_cache.TryGetValue (cacheKeyName, out res))
                    {
                        _cache.Remove (cacheKeyName);
                    }
                }
                _requestsByExpiration.Remove(timeToRemove[count]);
                ++count;
            }
            //Start deleting the rest of the items.
            var removedCount = 0;
            var removedTotal = 0;
            var csize = _cache.CurrentSize;
            // Phase two evicts entries in expiration order until the size fits. Within one
            // expiration time the largest responses go first, so fewer entries are evicted.
            while (count < timeToRemove.Count && _cache.CurrentSize > max)
            {
                //Re-sort this list based on size.
                MultiDictionary<int, CacheKey> sizeList = new MultiDictionary<int, CacheKey> ();
                foreach (var cacheKeyName in _requestsByExpiration [timeToRemove[count]])
                {
                    CacheValue res;
                    if (_cache.TryGetValue(cacheKeyName, out res))
                    {
                        sizeList.Add (res.Size, cacheKeyName);
                    }
                }

                //Order this list by response size
                var sizeTimeToRemove = new List<int> (sizeList.Keys);
                // Sort then Reverse gives descending size order.
                sizeTimeToRemove.Sort ();
                sizeTimeToRemove.Reverse ();
                foreach (var sizeToRemove in sizeTimeToRemove)
                {
                    // The size is checked at both loop levels, so eviction stops as soon as the
                    // cache fits.
                    if (_cache.CurrentSize <= max)
                        break;
                    foreach (var key in sizeList [sizeToRemove])
                    {
                        if (_cache.CurrentSize <= max)
                            break;
                        CacheValue res;
                        if (_cache.TryGetValue(key, out res))
                        {
                            removedTotal += res.Size;
                            removedCount++;
                            _cache.Remove(key);
                            _requestsByExpiration.RemoveValue (timeToRemove [count], key);
                        }
                    }
                }
                // The time key is kept while any entry under it survives. Otherwise it is removed
                // so the index does not accumulate empty buckets.
                if (!_requestsByExpiration [timeToRemove [count]].Any ())
                    _requestsByExpiration.Remove(timeToRemove[count]);
                ++count;
            }
            if (removedCount>0)
                AtlasLogger.Info($"ICS: Shrunk cache to make room Entries: {removedCount} Amount: {removedTotal}  Old size: {csize} New Size: {_cache.CurrentSize} Max: {_maxSize}");
        }

        /// <summary>
        /// This function populates all entries that are cached and not expired with the cached data in the passed
        /// response object.
        /// </summary>
        /// <remarks>
        /// NOTE: This can modify the input  fqlResponses.
        /// </remarks>
        /// <param name="fqlGroup">The FQL group.</param>
        /// <param name="calendar"> Calendar string </param>
        public void PopulateRequests (FqlGroup fqlGroup, string calendar)
        {
            // A group that cannot use the cache is neither read from it nor changed by it.
            if (!fqlGroup.CanUseCache)
                return;

            lock(_cacheLock)
            {
                var utcNow = DateTime.UtcNow;

                foreach (var requestResponsePair in fqlGroup.Requests)
                {
                    var cacheKey = new CacheKey(requestResponsePair.Key, calendar, fqlGroup.UseTickersLocalDatePolicy);

                    CacheValue cacheValue;
                    if (_cache.TryGetValue (cacheKey, out cacheValue))
                    {
                        // The same expiry rule as AddEntry. RemoveEntry can find the index entry
                        // only if both sides compute the identical time with the same MaxLife.
                        var expirationTime = cacheValue.TimeCached +
                                             Min(cacheValue.CacheDuration, MaxLife);

                        if (expirationTime <= utcNow)
                        {
                            // Expired entries are dropped lazily on read. The request keeps its
                            // existing response, so it gets fetched.
                            RemoveEntry (cacheKey, cacheValue);
                        }
                        else
                        {
                            // A copy of the cached list is handed out, so the caller cannot change
                            // the cached data through the response.
                            requestResponsePair.Value.Response = new List<Object>(cacheValue.CachedResponse.Response);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This function adds all new entries from the passed FQL group.
        /// </summary>
        /// <param name="fqlFetchedResponses">The fql fetched responses.</param>
        /// <param name="calendar"> Calendar string </param>
        public void SetResponses(FqlGroup fqlFetchedResponses, string calendar)
        {
            lock(_cacheLock)
            {
                var utcNow = DateTime.UtcNow;

                foreach (var requestResponse in fqlFetchedResponses.Requests)
                {
                    // Skips requests whose effective lifetime is zero or negative. Such requests
                    // are never cached.
                    if (utcNow+Min(requestResponse.Key.CacheDuration, MaxLife)<=utcNow)
                        continue;

                    var cacheValue = new CacheValue
                    {
                        CachedResponse = new FqlResponse (){ Response = new List<Object>(requestResponse.Value.Response)},
                        Size = requestResponse.Key.Size + requestResponse.Value.Size,
                        TimeCached = utcNow,
                        CacheDuration = requestResponse.Key.CacheDuration
                    };

                    var cacheKey = new CacheKey(requestResponse.Key, calendar, fqlFetchedResponses.UseTickersLocalDatePolicy);

                    // The sum is compared with a strict less-than. An entry that would make the
                    // cache exactly full goes through the shrink path.
                    if (cacheValue.Size + _cache.CurrentSize < _maxSize)
                        AddEntry(utcNow, cacheKey, cacheValue);
                    else if (cacheValue.Size < _maxSize)
                    {
                        // Frees just enough room for the new entry. Eviction can also remove an
                        // older entry under the same key, which AddEntry then replaces.
                        ShrinkCache (_maxSize - cacheValue.Size);
                        AddEntry(utcNow, cacheKey, cacheValue);
                    }
                    else
                    {
                        // A response too large to ever fit is not cached. Any older entry for the
                        // same key is removed so that stale data is not served instead.
                        CacheValue value;
                        if (_cache.TryGetValue(cacheKey, out value))
                        {
                            RemoveEntry(cacheKey, value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Clears the cache.
        /// </summary>
        public void Clear()
        {
            lock(_cacheLock)
            {
                _cache.Clear();

                _requestsByExpiration.Clear();
            }
        }

        /// <summary>
        /// Adds an new entry to the cache.
        /// </summary>
        /// <param name="insertTime">The insert time.</param>
        /// <param name="cacheKey">The request.</param>
        /// <param name="response">The response.</param>
        private void  AddEntry(DateTime insertTime, CacheKey cacheKey, CacheValue response)
        {
            CacheValue value;

            // An existing entry is removed first so that its old expiration index entry is removed
            // too. Overwriting only the store would leave a stale index key.
            if (_cache.TryGetValue(cacheKey, out value))
            {
                RemoveEntry(cacheKey, value);
            }

            _cache[cacheKey] = response;

            // Uses the request's CacheDuration, the same value stored in CacheValue.CacheDuration,
            // so the lookup in PopulateRequests computes the same time.
            var expirationTime = insertTime + Min(cacheKey.Request.CacheDuration, MaxLife);
            _requestsByExpiration.Add(expirationTime, cacheKey);
        }

        private void  RemoveEntry(CacheKey cacheKey, CacheValue response)
        {
            _cache.Remove(cacheKey);

            // The expiration time is recomputed with the current MaxLife. It matches the index
            // only if MaxLife has not shrunk since insertion. MaxLife's setter rebuilds the index
            // in that case.
            var expirationTime = response.TimeCached + Min(cacheKey.Request.CacheDuration, MaxLife);

            _requestsByExpiration.RemoveValue(expirationTime, cacheKey);
        }

        /// <summary>
        /// A MIN function for the two TimeSpans. Returns the smaller of the two inputs.
        /// </summary>
        /// <param name="ts1">The first TimeSpan.</param>
        /// <param name="ts2">The second TimeSpan.</param>
        /// <returns>The smaller of ts1 and ts2.</returns>
        public static TimeSpan Min(TimeSpan ts1, TimeSpan ts2)
        {
            return ts1 <= ts2 ? ts1 : ts2;
        }

        /// <summary>
        /// Wraps the dictionary and keeps a running byte total, so CurrentSize costs nothing. All
        /// changes must go through this class to keep the total correct.
        /// </summary>
        private class CacheStore : IEnumerable<KeyValuePair<CacheKey, CacheValue>>
        {
            public int CurrentSize
            {
                get { return _currentSize; }
            }

            private int _currentSize = 0;

            private Dictionary<CacheKey, CacheValue> _cache = new Dictionary<CacheKey, CacheValue>();

            public CacheValue this[CacheKey key]
            {
                get { return _cache[key]; }
                set
                {
                    CacheValue oldValue;
                    if (_cache.TryGetValue(key, out oldValue))
                        _currentSize -= oldValue.Size;
                    _cache[key] = value;
                    _currentSize += value.Size;
                }
            }

            public bool Remove(CacheKey key)
            {
                CacheValue value;
                if(_cache.TryGetValue(key, out value))
                {
                    _currentSize -= value.Size;
                }

                return _cache.Remove(key);
            }

            public void Clear()
            {
                _currentSize = 0;
                _cache.Clear();
            }

            /// <summary>
            /// Tries the get value.
            /// </summary>
            /// <param name="key">The key.</param>
            /// <param name="value">The value.</param>
            /// <returns>True if the key is a memeber of the cache, false otherwise.</returns>
            public bool TryGetValue(CacheKey key, out CacheValue value)
            {
                return _cache.TryGetValue(key, out value);
            }

            public IEnumerator<KeyValuePair<CacheKey, CacheValue>> GetEnumerator()
            {
                foreach (var pair in _cache)
                    yield return pair;
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                return GetEnumerator();
            }
        }

        /// <summary>
        /// Identity is the request, the calendar and the local-date policy. The same request under
        /// a different calendar or policy is a separate entry.
        /// </summary>
        private class CacheKey : IEquatable<CacheKey>
        {
            public FqlRequest Request { get { return _request; } }
            public string Calendar { get { return _calendar;} }
            public bool UseTickerLocalZeroDate {  get { return _useTickerLocalZeroDate;}}

            private readonly FqlRequest _request;
            private readonly string _calendar;
            private readonly bool _useTickerLocalZeroDate;

            public CacheKey(FqlRequest request, string calendar, bool useTickerLocalZeroDate)
            {
                if(request == null)
                    throw new ArgumentNullException();

                _request = request;
                // A null calendar is normalised to empty so that Equals and GetHashCode can call
                // members on it.
                _calendar = calendar ?? String.Empty;
                _useTickerLocalZeroDate = useTickerLocalZeroDate;
            }

            public override bool Equals(object obj)
            {

                if (obj == null) return false;
                CacheKey requestObj = obj as CacheKey;
                if (requestObj == null) return false;
                return Equals(requestObj);
            }

            public bool Equals(CacheKey cacheKey)
            {
                if ((object)cacheKey == null) return false;

                return Request.Equals(cacheKey.Request) && Calendar.Equals(cacheKey.Calendar)&& UseTickerLocalZeroDate.Equals(cacheKey.UseTickerLocalZeroDate);
            }

            public static bool operator ==(CacheKey cacheKey1, CacheKey cacheKey2)
            {
                // The operators call Equals on the left operand, so a null left side throws.
                return cacheKey1.Equals(cacheKey2);
            }

            public static bool operator !=(CacheKey cacheKey1, CacheKey cacheKey2)
            {
                return !cacheKey1.Equals(cacheKey2);
            }

            public override int GetHashCode()
            {
                return (Request.GetHashCode() ^ Calendar.GetHashCode()) + 23 * UseTickerLocalZeroDate.GetHashCode();
            }
        }

        private class CacheValue
        {
            public FqlResponse CachedResponse { get; set; }
            public int Size { get; set; }
            public DateTime TimeCached { get; set; }
            public TimeSpan CacheDuration { get; set; }
        }

    }
}
