using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    /// <summary>
    /// Wrapper which forwards calls to APV, but which can be mocked.
    /// </summary>
    public class ApvWrapper : IAtlasProductValidityWrapper
    {
        /// <inheritdoc />
        public bool IsAtlasFeatureActive(string atlasFeature)
        {
            // Forwards to the static validity check so callers depending on the interface can
            // substitute a fake.
            return AtlasProductValidity.IsAtlasFeatureActive(atlasFeature);
        }
    }
}
