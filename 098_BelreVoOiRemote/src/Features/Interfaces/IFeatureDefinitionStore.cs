using BelreVo.OiRemote.Features.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.Features.Interfaces
{
    /// <summary>
    ///     Provides a read-only set of <see cref="FeatureDefinition"/> instances.
    /// </summary>
    public interface IFeatureDefinitionStore
    {
        /// <summary>
        ///     Gets a feature by its ID.
        /// </summary>
        /// <param name="id">The ID of the feature to get.</param>
        /// <returns>The feature with the specified <paramref name="id"/>, or <c>null</c> if not found.</returns>
        Task<FeatureDefinition> GetFeatureByIdAsync(string id);

        /// <summary>
        /// Gets a list of feature definitions valid for the current Sidebar application.
        /// </summary>
        /// <returns>An enumerable containing the Sidebar feature definitions.</returns>
        IEnumerable<FeatureDefinition> GetValidSidebarFeatureDefinitions();
    }
}
