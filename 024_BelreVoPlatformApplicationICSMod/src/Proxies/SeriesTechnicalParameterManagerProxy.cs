/*
 * Exposes a series technical parameter manager through two bindings set up in the constructor. One
 * binding carries the manager's parameter collection as key/value string pairs. The other carries
 * a flag derived from the manager's group parameter manager property. Callers read both through
 * plain getters.
 */
using System.Collections.Generic;
using Spr = BelreVo.Platform.Application.ICS.Model.TechnicalParameters.SeriesTechnicalParameterManager;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public class SeriesTechnicalParameterManagerProxy : ModelProxy
    {
        private Spr _seriesTechnicalParameter;
        /// <summary>
        /// This value is the proxy-side property name passed to TransformProperty for the flag; its
        /// value is the same text as the constant's own name.
        /// </summary>
        public const string HasGroupParameterManagerProperty = "HasGroupParameterManagerProperty";

        private readonly Core.BoundCollectionProperty<KeyValuePair<string, string>> _technicalParameters;
        private readonly Core.TransformedProperty<TechnicalParameters.GroupTechnicalParameterManager, bool> _hasGroupTechnicalParameters;

        public SeriesTechnicalParameterManagerProxy(Spr seriesManager, 
            ICoordinator coordinator,
            IProxyFactory proxyFactory)
            : base(seriesManager, coordinator, proxyFactory)
        {
            this._seriesTechnicalParameter = seriesManager;

            // The collection is bound under the proxy name "TechnicalParameters" to the model
            // property named by Spr.SeriesTechnicalParameterManagerProperty.
            this._technicalParameters = this.BindCollection<KeyValuePair<string, string>>("TechnicalParameters", seriesManager, Spr.SeriesTechnicalParameterManagerProperty);
            // The transform maps the group manager to true when one is set and false when it is
            // null. The proxy therefore exposes only whether a group manager exists, never the
            // manager itself.
            this._hasGroupTechnicalParameters = this.TransformProperty<TechnicalParameters.GroupTechnicalParameterManager, bool>(HasGroupParameterManagerProperty, seriesManager, manager => manager != null, Spr.GroupTechnicalParameterManagerProperty);
        }

        #region Public Properties

        /// <summary>
        /// List of technical parameters
        /// </summary>
        public IEnumerable<KeyValuePair<string, string>> TechnicalParameters
        {
            get { return this._technicalParameters.Value; }
        }

        public bool HasGroupTechnicalParameters
        {
            get { return this._hasGroupTechnicalParameters.Value; }
        }
        #endregion
    }
}
