/*
 * Keeps a process-wide store of ticker metadata, backed by a GroupFetcherCacheManager keyed by
 * ticker string. The first call to GetOrCreateInstance fixes the DAO, and later calls return the
 * same instance and ignore their argument. Every read and queue method passes false for
 * invalidateCache, so nothing here forces a refetch. The overloads that take a DAO forward it to
 * the manager for that call.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata
{
    public class TickerMetadataCache
    {
        private static readonly object LockObject = new object();
        private static volatile TickerMetadataCache _instance;
        private readonly GroupFetcherCacheManager<string, TickerMetadata> _fetcherManager;

        public static TickerMetadataCache GetOrCreateInstance(IFetchDao<string, TickerMetadata> dao)
        {
            // Uses double-checked locking: the volatile field lets the unlocked check see a fully
            // built instance, and the second check under the lock stops two threads from both
            // constructing one.
            if (_instance == null)
            {
                lock (LockObject)
                {
                    if (_instance == null)
                        _instance = new TickerMetadataCache(dao);
                }
            }
            return _instance;
        }

        /// <summary>
        /// The constructor is internal, so code in this assembly can build separate instances
        /// outside the shared one.
        /// </summary>
        internal TickerMetadataCache(IFetchDao<string, TickerMetadata> dao)
        {
            _fetcherManager = new GroupFetcherCacheManager<string, TickerMetadata>(dao);
        }

        public TickerMetadata GetMetadata(string ticker, IFetchDao<string, TickerMetadata> fetchMetadataDao)
        {
            return _fetcherManager.GetData(ticker, false, fetchMetadataDao);
        }

        public IDictionary<string, TickerMetadata> GetMetadata(IEnumerable<string> tickers, IFetchDao<string, TickerMetadata> fetchMetadataDao)
        {
            return _fetcherManager.GetData(tickers, false, fetchMetadataDao);
        }

        public TickerMetadata GetMetadata(string ticker)
        {
            return _fetcherManager.GetData(ticker, false);
        }

        public IDictionary<string, TickerMetadata> GetMetadata(IEnumerable<string> tickers)
        {
            return _fetcherManager.GetData(tickers, false);
        }
        public void QueueTickerMetadataFetchJobs(IEnumerable<string> tickers)
        {
            _fetcherManager.QueueFetchJobs(tickers, false);
        }
        public void QueueTickerMetadataFetchJob(string ticker)
        {
            _fetcherManager.QueueFetchJob(ticker, false);
        }
    }
}
