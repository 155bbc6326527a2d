/*
 * Provides a lazily created, process-wide cache that returns the TradingRecord for a ticker.
 * Loading and caching are handled by a GroupFetcherCacheManager built over the fetch DAO.
 */
using BelreVo.Platform.Application.ICS.General.FetcherCache;

namespace BelreVo.Platform.Application.ICS.General.TradingRecord
{
    public class TradingRecordCache
    {
        private static readonly object LockObject = new object();
        private static volatile TradingRecordCache _instance;
        private readonly GroupFetcherCacheManager<string, TradingRecord> _groupFetcherCacheManager;

        public static TradingRecordCache Instance
        {
            get
            {
                if (_instance == null)
                {
                    // Double-checked locking: the volatile field and the second null check under
                    // the lock ensure that only one default instance is created, even when threads
                    // race.
                    lock(LockObject)
                    {
                        if (_instance == null)
                            _instance = new TradingRecordCache(new TradingRecordFetchDao());
                    }
                }

                return _instance;
            }
        }

        /// <summary>
        /// Callers can build a separate cache over a different DAO; it is not linked to Instance.
        /// </summary>
        public TradingRecordCache(IFetchDao<string, TradingRecord> dao)
        {
            this._groupFetcherCacheManager = new GroupFetcherCacheManager<string, TradingRecord>(dao);
        }

        public TradingRecord GetTradingRecord(string ticker)
        {
            return this._groupFetcherCacheManager.GetData(ticker, false);
        }
    }
}
