/*
 * Fetches values on a dedicated background thread that runs a WPF Dispatcher, and uses dispatcher
 * priorities to order the work. Speculative prefetches run at ApplicationIdle, refreshes of
 * invalidated keys at Background, and blocking reads at Send, the highest priority. Every queued
 * job ends in DoFetchJob, which skips keys already cached, calls the default DAO and writes the
 * result into the shared cache. GetData reads the cache, fetches any misses synchronously through
 * FetchQueuedJobs, and fills remaining gaps with empty invalid placeholders. Dispose shuts the
 * dispatcher down before the base class disposes the cache.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
    public class PriorityQueueFetcherCacheManager<K, V> : FetcherCacheManager<K, V>
        where V : class, new()
    {
        private readonly object _dispatcherLock= new object();
        private Boolean _disposed;
        private Thread _dispatcherThread;
        private Dispatcher _dispatcher;
        private TimeSpan _timeToSleepBetweenAsyncFetches;
        private Boolean _isInitialized;
        private object _initSychObject = new object();
        private object _inFlightLock = new object();

        /// <summary>
        /// Tracks fetches currently awaited by GetData, per key, so concurrent callers that want
        /// the same key wait on one dispatcher operation instead of queuing duplicates.
        /// </summary>
        private Dictionary<K, DispatcherOperation> _inFlightOperations = new Dictionary<K, DispatcherOperation>();

        public PriorityQueueFetcherCacheManager(IFetchDao<K, V> defaultDao, TimeSpan timeToSleepBetweenLowPriorityFetches) : base(defaultDao)
        {
            _timeToSleepBetweenAsyncFetches = timeToSleepBetweenLowPriorityFetches;
            // The thread captures its own Dispatcher and signals before entering the message loop.
            // The constructor must not return until _dispatcher is set, since every queuing method
            // dereferences it.
            _dispatcherThread = new Thread(() =>
            {
                lock (_initSychObject)
                {
                    _dispatcher = Dispatcher.CurrentDispatcher;
                    _isInitialized = true;
                    Monitor.Pulse(_initSychObject);
                }
                Dispatcher.Run();
            })
            { Name = "ICS Queue Fetching" };
            _dispatcherThread.IsBackground = true;
            _dispatcherThread.Start();

            // Checking _isInitialized under the lock before waiting covers the case where the
            // thread has already pulsed, which would otherwise leave this wait hanging.
            lock (_initSychObject)
            {
                if (!_isInitialized) 
                    Monitor.Wait(_initSychObject);
            }
            if (!_isInitialized) 
                throw new InvalidOperationException("Race condition in constructor, object improperly initialized");
        }

        /// <summary>
        /// Invalidated keys are refetched at Background priority, ahead of pending idle prefetches;
        /// requests without invalidation only add ApplicationIdle prefetches.
        /// </summary>
        public override void QueueFetchJobs(IEnumerable<K> keys, Boolean invalidateCache)
        {
            if (invalidateCache) _cache.InvalidateEntries(keys);

            if (invalidateCache)
                FetchMedianPriorityAsyncJobs(keys);
            else
                FetchLowPriorityAsyncJobs(keys);
        }

        public override IDictionary<K, V> GetData(IEnumerable<K> keys, Boolean invalidateCache)
        {
            //block till all async jobs regarding these keys are done
            var value = keys.ToList();
            if (invalidateCache)
                _cache.InvalidateEntries(value);

            // Keys not returned here are fetched synchronously, one at a time, and the cache is
            // then read again for just those keys.
            var existingEntries = _cache.ReadCache(value);

            var nonExistingKey = value.Except(existingEntries.Keys);

            if (nonExistingKey.Any())
            {
                FetchQueuedJobs(nonExistingKey);
                var entries = _cache.ReadCache(nonExistingKey);
                foreach (var pair in entries)
                    existingEntries.Add(pair);

                nonExistingKey = nonExistingKey.Except(entries.Keys);
            }

            // Keys still missing, for example because the DAO threw, get a placeholder. The result
            // therefore holds every requested key, so the single-key GetData indexer succeeds, and
            // such callers receive a new V() rather than null.
            foreach (var k in nonExistingKey)
                existingEntries.Add(k, new Invalidatable<V>());

            var rv = new Dictionary<K, V>();

            foreach (var pair in existingEntries)
                rv[pair.Key] = pair.Value.Value;

            return rv;
        }


        protected void FetchLowPriorityAsyncJobs(IEnumerable<K> keys)
        {
            //don't do anything if the user passes a negative sleep time
            if (_timeToSleepBetweenAsyncFetches.TotalMilliseconds < 0)
                return;

            // The cast applies before the division: 250 ms gives 250 / 100 = 2 sleep items per
            // key, and anything under 100 ms gives none.
            var sleepLoopIterations = (int)_timeToSleepBetweenAsyncFetches.TotalMilliseconds / 100;
            foreach(var key in keys)
            {
                var k = key;
                //sleep to lower the priority to a user-defined interval
                for (var i = 0; i < sleepLoopIterations; i++)
                {
                    // Each 100 ms sleep item runs on the dispatcher thread at the same idle
                    // priority, so the fetches queued after them are spaced out by roughly the
                    // configured time. Higher-priority work that arrives meanwhile can still wait
                    // up to 100 ms for a running sleep to end.
                    lock (_dispatcherLock)
                    {
                        _dispatcher.BeginInvoke(
                            new ThreadStart(() =>
                            {
                                Thread.Sleep(100);
                            }), DispatcherPriority.ApplicationIdle);
                    }
                }

                lock (_dispatcherLock)
                {
                    _dispatcher.BeginInvoke(
                            new ThreadStart(() =>
                            {
                                DoFetchJob(k);
                            })
                        , DispatcherPriority.ApplicationIdle);
                }
            }
        }
        protected void FetchMedianPriorityAsyncJobs(IEnumerable<K> keys)
        {
            foreach (var key in keys)
            {
                var k = key;
                lock (_dispatcherLock)
                {
                    _dispatcher.BeginInvoke(
                        new ThreadStart(() =>
                        {
                            DoFetchJob(k);
                        }), DispatcherPriority.Background);
                }
            }
        }
        protected void FetchQueuedJobs(IEnumerable<K> keys)
        {
            foreach (var key in keys)
            {
                var k = key;
                DispatcherOperation operation;
                lock (_inFlightLock)
                {
                    // Only the first caller for a key queues a job, and later callers reuse its
                    // operation. Send priority puts the job ahead of every queued prefetch and
                    // sleep item.
                    if (!_inFlightOperations.TryGetValue(k, out operation))
                    {
                        lock (_dispatcherLock)
                        {
                            operation = _dispatcher.BeginInvoke(
                            new ThreadStart(() =>
                            {
                                DoFetchJob(k);
                            }), DispatcherPriority.Send);
                        }
                        _inFlightOperations.Add(k, operation);
                    }
                }

                //waits for the fetch job to be completed by the dispatcher
                operation.Wait();

                // The entry is removed after the wait, so a later GetData for this key queues a
                // new operation instead of reusing a finished one.
                lock (_inFlightLock)
                {
                    _inFlightOperations.Remove(k);
                }
            }
        }
        private void DoFetchJob(K k)
        {
            //the reason we need to recheck here is that this function is re-entrant within itself since all the async calls feed back through this function; if this function is thrashed, the dispatcher can be stuffed with a ton of duplicate async jobs
            //In the event the data pipeline becomes massively non-responsive that starts to occur
            if (_cache.KeyExists(k, true)) return;

            V data;
            try
            {
                data = DefaultFetchDao.DoFetch(k);
            }
            catch (Exception ex)
            {
                AtlasLogger.Error("Priority Queue Fetcher Cache Fetch failed", ex);
                // A failed fetch leaves the key uncached, so a later request can fetch it again.
                return;
            }
            // A null result from the DAO is still written to the cache, as an empty entry marked
            // invalid, rather than being skipped.
            if (data == null)
            {
                ProcessWithNewlyFetchedValue(k, new Invalidatable<V>());
                return;
            }
            ProcessWithNewlyFetchedValue(k, new Invalidatable<V>(data));
        }

        /// <summary>
        /// This virtual hook lets subclasses intercept each fetched entry before, or instead of,
        /// writing it to the cache.
        /// </summary>
        protected virtual void ProcessWithNewlyFetchedValue(K key, Invalidatable<V> val)
        {
            _cache.TryWriteToCache(key, val);
        }

        protected override void Dispose(Boolean isDisposing)
        {
            // The non-short-circuit & evaluates both operands; the body runs only on the first
            // explicit Dispose.
            if (!_disposed & isDisposing)
            {
                lock (_dispatcherLock)
                {
                    // InvokeShutdown ends the thread's message loop so that Join returns. The
                    // cache is disposed only after that, so no fetch on the dispatcher thread can
                    // still be writing to it.
                    _dispatcher.InvokeShutdown();
                    _dispatcherThread.Join();
                    _disposed = true;
                }
                base.Dispose(true);
            }
        }
    }
}
