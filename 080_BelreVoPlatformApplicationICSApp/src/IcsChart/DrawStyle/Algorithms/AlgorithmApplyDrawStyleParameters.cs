/*
 * Bundles the inputs for one draw-style change: the style being left, the style to apply, extra
 * child object ids for the series, ids of further parent series, and data proxies keyed by role.
 * The constructor sets every property once, and DrawStyleAlgorithm and its factory then read them.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    public sealed class AlgorithmApplyDrawStyleParameters
    {
        public IcsDrawStyle PreviousDrawStyle { get; private set; }

        public IcsDrawStyle TargetDrawStyle { get; private set; }

        public IEnumerable<string> AdditionalChildren { get; private set; }

        public IEnumerable<string> AdditionalDataParents { get; private set; }

        public IDictionary<string, DataProxy> DataProxiesByRole { get; private set; }

        public AlgorithmApplyDrawStyleParameters(
            IcsDrawStyle previousDrawStyle,
            IcsDrawStyle targetDrawStyle,
            IEnumerable<string> additionalChildren,
            IEnumerable<string> additionalDataParents,
            IDictionary<string, DataProxy> dataProxiesByRole)
        {
            // Only the previous draw style may be null, which means no style is being replaced.
            // The collections are stored as given, not copied.
            Contract.Requires(targetDrawStyle != null);
            Contract.Requires(additionalChildren != null);
            Contract.Requires(additionalDataParents != null);
            Contract.Requires(dataProxiesByRole != null);

            this.PreviousDrawStyle = previousDrawStyle;
            this.TargetDrawStyle = targetDrawStyle;
            this.AdditionalChildren = additionalChildren;
            this.AdditionalDataParents = additionalDataParents;
            this.DataProxiesByRole = dataProxiesByRole;
        }
    }
}
