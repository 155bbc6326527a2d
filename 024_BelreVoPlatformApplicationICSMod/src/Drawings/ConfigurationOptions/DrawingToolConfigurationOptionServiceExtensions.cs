/*
 * Adds an extension that asks the configuration option service for an option's classification and
 * reports whether that classification shares any affinity flag with a target set.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// The extensions for <see cref="IDrawingToolConfigurationOptionService"/>
    /// </summary>
    public static class DrawingToolConfigurationOptionServiceExtensions
    {
        #region IDrawingToolConfigurationOptionService

        public static bool FilterOptionByAffinities(this IDrawingToolConfigurationOptionService configOptionService, ConfigurationOption option, ConfigurationOptionAffinities targetOptionAffinities)
        {
            System.Diagnostics.Contracts.Contract.Requires(configOptionService != null);
            System.Diagnostics.Contracts.Contract.Requires(option != null);

            var descriptor = option.Descriptor;

            var classification = configOptionService.GetOptionClassification(descriptor);

            // The bitwise AND keeps only flags present on both sides; for example, affinities A|B
            // against a target of B gives B, a match, while against C it gives None.
            var matchedAffinities = classification.Affinities & targetOptionAffinities;

            // A target of None can never match, because the AND is then always None.
            var isMatched = ConfigurationOptionAffinities.None != matchedAffinities;

            return isMatched;
        }
        #endregion IDrawingToolConfigurationOptionService
    }
}
