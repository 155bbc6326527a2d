/*
 * Shows which curve a base-curve spread is measured against, derived from the chart's primary
 * identifiers, and produces the matching spread mode. Two chained transforms do the work. The
 * first turns the chart's identifier state into an identifier collection held on this view model,
 * and the second takes the displayed id from that collection.
 */
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class BaseCurveViewModel : SpreadModeViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members

        /// <summary>
        /// Both transforms use this name: the first publishes under it and the second reads it from
        /// this object, so the two must agree.
        /// </summary>
        private const string _primaryIdentifiersPropertyName = "PrimaryIdentifiers";

        private readonly TransformedProperty<IdentifiersState, IdentifierCollection> _primaryIdentifiers;
        private readonly TransformedProperty<IdentifierCollection, string> _baseCurveId;
        #endregion

        #region Public Interface

        public string BaseCurveId => _baseCurveId.Value;

        #endregion

        #region Constructors

        public BaseCurveViewModel(IServiceProvider services, YieldCurveChartProxy chart) :
            base(services, YieldCurveSpreadMode.BaseCurve)
        {
            _primaryIdentifiers = TransformProperty(_primaryIdentifiersPropertyName, chart,
                nameof(YieldCurveChartProxy.PrimaryIdentifiersState),
                (IdentifiersState state) => IdentifierCollection.IdentifierStateToCollection(state));

            // When Active is null or empty the id falls back to an empty string.
            _baseCurveId =
                TransformProperty(nameof(BaseCurveId), this, _primaryIdentifiersPropertyName, (IdentifierCollection idColl) => idColl.Active?.FirstOrDefault() ?? String.Empty);
        }

        #endregion

        #region Private Methods

        public override SpreadMode CreateSpreadMode()
        {
            return new BaseCurve();
        }
        #endregion
    }
}
