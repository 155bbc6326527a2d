using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.HostContext.Enums;
using System.Collections.Generic;

namespace BelreVo.OiRemote.Features.Interfaces
{
    /// <summary>
    /// Filters feature definitions relevant to the sidebar.
    /// </summary>
    public interface IOiRemoteSidebarFeatureDefinitionFilter
    {
        /// <summary>
        /// Filters a collection of feature definitions and returns those relevant (or otherwise applicable) to the sidebar.
        /// </summary>
        /// <param name="featureDefinitions">The feature definitions.</param>
        /// <param name="appType">The application type of the feature definitions that should be included.</param>
        /// <returns>The filtered feature definitions.</returns>
        IEnumerable<FeatureDefinition> FilterValidSidebarFeatureDefinitions(
            IEnumerable<FeatureDefinition> featureDefinitions,
            HostContextAppType appType);
    }
}
