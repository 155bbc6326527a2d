/*
 * Serves as the base for caches that fill themselves by fetching values for keys through an
 * IFetchDao. Subclasses decide how batches are fetched and queued. The single-key QueueFetchJob
 * and GetData wrap the key in a one-item list and forward to those batch methods. The shared
 * ConcurrentCache is created here and disposed once through the standard dispose pattern.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
    public abstract class FetcherCacheManager<K, V> : IFetcherCacheManager<K, V>, IDisposable
        where V : class, new()
    {
        protected IFetchDao<K, V> _defaultFetchDao;

        protected ConcurrentCache<K, V> _cache = new ConcurrentCache<K, V>();

        public FetcherCacheManager(IFetchDao<K, V> defaultDao)
        {
            Contract.Requires(defaultDao != null);
            _defaultFetchDao = defaultDao;
        }

        protected IFetchDao<K, V> DefaultFetchDao { get { return _defaultFetchDao; } }

        public void QueueFetchJob(K key, Boolean invalidateCache)
        {
            QueueFetchJobs(new List<K>() {key}, invalidateCache);
        }
        public abstract void QueueFetchJobs(IEnumerable<K> keys, Boolean invalidateCache);
        public V GetData(K key, Boolean invalidateCache)
        {
            Contract.Requires(key != null);
            // Relies on the batch overload returning an entry for every requested key; otherwise
            // the indexer throws KeyNotFoundException.
            return GetData(new List<K>() {key}, invalidateCache)[key];
        }

        public abstract IDictionary<K, V> GetData(IEnumerable<K> keys, Boolean invalidateCache);

        public IEnumerable<K> DumpAllKeys()
        {
           return _cache.DumpAllKeys();
        }

        private volatile Boolean _isDisposed;
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(Boolean isDisposing)
        {
            // The flag turns repeated Dispose calls into no-ops; the cache is released only on an
            // explicit Dispose, not from a finaliser.
            if (_isDisposed) return;
            if (isDisposing)
                _cache.Dispose();
            _isDisposed = true;
        }
    }
}
