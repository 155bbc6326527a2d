namespace BelreVo.OiRemote.Features.Wrappers
{
    /// <summary>
    /// Checks whether an Atlas feature is licensed. The result may be cached, and forceNewValue
    /// bypasses the cache.
    /// </summary>
    internal interface IAtlasProductValidity
    {
        /// <summary>
        /// Exposes a simple method (along with calling ProductValidity.IsProductValid and looking up the associated featureName)
        /// for UI features to determine if an Atlas feature is active.
        /// </summary>
        /// <param name="atlasFeature">The Atlas feature</param>
        /// <param name="forceNewValue">Whether to force refresh the cached value</param>
        /// <returns>True if the Atlas feature is avaialble; False if the feature needs to be purchased.</returns>
        bool IsAtlasFeatureActive(string atlasFeature, bool forceNewValue = false);
    }
}
