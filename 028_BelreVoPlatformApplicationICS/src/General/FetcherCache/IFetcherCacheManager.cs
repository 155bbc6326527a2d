using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache
{
    /// <summary>
    /// Provides base functionality for secondary caches that back filled by ALVATEC
    /// </summary>
    /// <typeparam name="K"></typeparam>
    /// <typeparam name="V"></typeparam>
    public interface IFetcherCacheManager<K, V>
        where V : class, new()
    {
        /// <summary>
        /// Queues fetches without waiting for them. invalidateCache forces refetching of keys
        /// already cached.
        /// </summary>
        void QueueFetchJobs(IEnumerable<K> keys, bool invalidateCache);

        /// <summary>
        /// Accepts a list of keys and returns a dictionary of the corresponding Metadata objects. Cache
        /// misses are fetched from the ALVATEC and cache hits are returned. Misses are as well as the
        /// Metadata objects are cached.
        /// </summary>
        /// <param name="keys"> Ticker objects that need metadata fetched </param>
        /// <param name="invalidateCache"> </param>
        /// <returns> Dictionary of ticker-Metadata pairs containing the metadata fetched. This
        ///         dictionary is subject to partial completion - consumers must account for the cases
        ///         wherein not all metadata the consumer expects will be fetched. </returns>
        IDictionary<K, V> GetData(IEnumerable<K> keys, bool invalidateCache);
    }
}
