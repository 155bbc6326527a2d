/*
 * Forwards feature-activity checks to the static AtlasProductValidity class through
 * IAtlasProductValidity, so callers can substitute another implementation.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.Features.Wrappers
{
    /// <summary>
    /// Wrapper implementation for static AtlasProductValidity class
    /// </summary>
    internal class AtlasProductValidityWrapper : IAtlasProductValidity
    {
        public bool IsAtlasFeatureActive(string atlasFeature, bool forceNewValue = false)
        {
            return AtlasProductValidity.IsAtlasFeatureActive(atlasFeature, forceNewValue);
        }
    }
}
