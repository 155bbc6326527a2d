using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook
{
    internal partial class LeoExcelApp
    {
        /// <summary>
        /// What the array conversion commands turn the =FDS arrays into.
        /// </summary>
        internal enum ArrayConversionType
        {
            DynamicArray,
            CSEArray
        }

        /// <summary>
        /// The cache operation whose metrics are logged.
        /// </summary>
        private enum CacheOperation
        {
            Read,
            Write
        }

        /// <summary>
        /// How long a cache operation took, how large the cache was, and its error if it failed;
        /// logged as JSON.
        /// </summary>
        private partial struct CacheMetrics
        {
            public long TimeInMs;
            public int Size;
            public string Error;
        }

        /// <summary>
        /// A cache read: its formula results by query key (null when there is no cache) and its
        /// metrics.
        /// </summary>
        private struct CacheResults
        {
            public Dictionary<string, object> CacheDict;
            public CacheMetrics Metrics;
        }
    }
}
