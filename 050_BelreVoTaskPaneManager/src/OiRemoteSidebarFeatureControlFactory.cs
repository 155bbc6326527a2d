using System.Collections.Generic;
using System.Linq;
using BelreVo.OiRemote.Features.Interfaces;
using BelreVo.OiRemote.Features.Models;
using BelreVo.TaskPane.Panes.OiRemote;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Class to construct <see cref="OiRemoteSidebarControl"/>s found in the relevant section of the settings.json.
    /// </summary>
    internal class OiRemoteSidebarFeatureControlFactory
    {
        /// <summary>
        /// Shared with PaneFactory, so both the control list and the wrapper list read the same
        /// store of feature definitions.
        /// </summary>
        private readonly IFeatureDefinitionStore _featureDefinitionStore;

        /// <summary>
        /// Constructor (only <see cref="PaneFactory"/> should be using this class).
        /// </summary>
        /// <param name="featureDefinitionStore">Store used for retrieving sidebar OI remote <see cref="FeatureDefinition"/> definitions.</param>
        internal OiRemoteSidebarFeatureControlFactory(IFeatureDefinitionStore featureDefinitionStore) => _featureDefinitionStore = featureDefinitionStore;

        /// <summary>
        /// Constructs a list of sidebar <see cref="OiRemoteSidebarControl"/>s specified by the webOnly page of settings.json.
        /// </summary>
        /// <returns>List of <see cref="OiRemoteSidebarControl"/>s based on valid sidebar <see cref="FeatureDefinition"/>s registered at runtime via <see cref="IFeatureDefinitionStore"/>.</returns>
        public IReadOnlyCollection<OiRemoteSidebarControl> CreateOiRemoteSidebarControls() =>
            _featureDefinitionStore
                .GetValidSidebarFeatureDefinitions()
                .Select((feature) => new OiRemoteSidebarControl(feature))
                .ToList();

        /// <summary>
        /// Constructs a list of <see cref="HostableControlWrapper"/>s to be used wherever necessary to retrieve a list of sidebar controls without needing the actual instantiation of the controls.
        /// </summary>
        /// <returns>List of <see cref="HostableControlWrapper"/>s for valid sidebar <see cref="FeatureDefinition"/>s registered at runtime via <see cref="IFeatureDefinitionStore"/>.</returns>
        public IReadOnlyCollection<HostableControlWrapper> CreateOiRemoteSidebarControlWrappers() =>
            _featureDefinitionStore
                .GetValidSidebarFeatureDefinitions()
                .Select((feature) => new HostableControlWrapper(new PaneFactory.PaneClassInfo(PaneFactory.PaneType.OIRemote, feature.Id, feature.UI.Title)))
                .ToList();
    }
}
