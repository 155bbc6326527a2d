using System.Collections.Generic;

using Spr = BelreVo.Platform.Application.ICS.Model.TechnicalParameters.GroupTechnicalParameterManager;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Exposes the group manager's technical parameters as a collection bound for reading from the
    /// interface.
    /// </summary>
    public class GroupTechnicalParameterManagerProxy : ModelProxy
    {
        protected Spr _groupTechnicalParameter;
        private readonly Core.BoundCollectionProperty<KeyValuePair<string, string>> _technicalParameters;

        public GroupTechnicalParameterManagerProxy(Spr groupManager, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(groupManager, coordinator, proxyFactory)
        {
            this._groupTechnicalParameter = groupManager;
            // The proxy property name must stay "TechnicalParameters" and the model property name
            // must stay "GroupTechnicalParameters" for the binding to follow changes.
            this._technicalParameters = this.BindCollection<KeyValuePair<string, string>>("TechnicalParameters", groupManager, "GroupTechnicalParameters");
        }

        #region Public Properties

        /// <summary>
        /// List of technical parameters
        /// </summary>
        public IEnumerable<KeyValuePair<string, string>> TechnicalParameters
        {
            get { return this._technicalParameters.Value; }
        }
        #endregion
    }
}
