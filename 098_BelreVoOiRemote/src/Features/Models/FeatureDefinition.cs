using System;
using System.Collections.Generic;
using BelreVo.OiRemote.Features.Options;
using BelreVo.OiRemote.Features.Services;

namespace BelreVo.OiRemote.Features.Models
{
    /// <summary>
    /// Represents the complete definition of a feature system feature.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    public class FeatureDefinition
    {
        /// <summary>
        /// Gets or sets the unique identifier for the feature.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the version string for the feature. Defaults to "1.0.0".
        /// </summary>
        public string Version { get; set; } = "1.0.0";

        /// <summary>
        /// Gets or sets the service type for the feature (Dialog, Sidebar, or Banner).
        /// </summary>
        public ServiceType Service { get; set; }

        /// <summary>
        /// Gets or sets the list of required primitives for this feature.
        /// Defaults to empty collection.
        /// </summary>
        public IReadOnlyCollection<string> RequiredPrimitives { get; set; } = Array.Empty<string>();

        /// <summary>
        /// Gets or sets the UI options for the feature (polymorphic based on service type).
        /// </summary>
        public UIOptions UI { get; set; }
    }
}
