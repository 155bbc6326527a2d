using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// A class used to manage the formula metadata cache.
    /// </summary>
    public class FormulaMetadataCacheManager
    {
        /// <summary>
        /// a lock object to ensure thread safety
        /// </summary>
        private static readonly object CreationLock = new object();

        /// <summary>
        /// The formula metadata cache
        /// </summary>
        private static GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata> _formulaCache;


        /// <summary>
        /// Used to retrieve the Formula Metadata Cache Singleton. Note that you must request distinct types for different servers.
        /// </summary>
        /// <param name="fetchFormulaMetadataProtocol">The fetch formula metadata protocol used if the singleton has not been created. NOT USED OTHERWISE</param>
        /// <returns>the formula metadata cache</returns>
        public static GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>
            GetFormulaMetadataCache(
                IServiceProtocol<FetchFormulaMetadataResponse> fetchFormulaMetadataProtocol)
        {
            // The lock makes check-and-create atomic, so concurrent first callers end up with one
            // shared cache.
            lock (CreationLock)
            {
                if (_formulaCache == null)
                {
                    // Only the first caller's protocol is used; later arguments are ignored, so a
                    // different server's protocol passed here will not take effect.
                    _formulaCache = CreateFormulaMetadataCacheManager(fetchFormulaMetadataProtocol);
                }
                return _formulaCache;
            }
        }
    
        /// <summary>
        /// This method creates a formula metadata cache manager from a FormulaMetadataDao
        /// </summary>
        /// <param name="fetchFormulaMetadataProtocol">the function protocol</param>
        /// <returns>a new formula metadata cache manager</returns>
        public static GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>
            CreateFormulaMetadataCacheManager(IServiceProtocol<FetchFormulaMetadataResponse> fetchFormulaMetadataProtocol)
            =>
                new GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>(
                    new FormulaMetadataDao(fetchFormulaMetadataProtocol));
    }
}
