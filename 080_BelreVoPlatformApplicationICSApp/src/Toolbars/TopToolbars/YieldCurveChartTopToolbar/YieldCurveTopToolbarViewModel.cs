/*
 * Supplies the yield curve chart's top toolbar with the primary identifiers, the graph-all mode
 * flag and the allowed identifier types, each derived from a property of the yield curve chart
 * proxy. Reads flow from the proxy into transformed or bound properties. Writes go back through
 * the proxy's async setters. The values shown therefore follow the proxy rather than any local
 * assignment.
 */
namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.YieldCurveChartTopToolbar
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using BelreVo.Platform.Application.ICS.Application.AddSeriesWidget;
    using BelreVo.Platform.Application.ICS.Application.Controls;
    using BelreVo.Platform.Application.ICS.Application.Parameters;
    using log4net;
    using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using GalaSoft.MvvmLight.Command;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using System.Collections.Generic;


public class YieldCurveTopToolbarViewModel : TopToolbarViewModel
    {
        public override double CollapseWidthNewOpenSaveChart => 530.0;

        public override double CollapseWidthRightPanel => 480;

        private readonly TransformedProperty<IdentifiersState, IdentifierCollection> _primaryIdentifiers;
        private readonly BoundSynchronousProperty<IdentifierCollection> _primaryIdentifiersBinding;
        private readonly BoundProperty<bool> _isGraphAllMode;
        private readonly TransformedProperty<ChartBehavior, IEnumerable<string>> _identifierTypes;
        private readonly YieldCurveChartProxy _yieldCurveChart;

        public BoundSynchronousProperty<IdentifierCollection> PrimaryIdentifiersBinding => _primaryIdentifiersBinding;
        public bool IsGraphAllMode
        {
            get => _isGraphAllMode.Value;
            // The setter stores nothing locally; the getter keeps returning the bound proxy value
            // until the proxy's own IsGraphAllMode changes.
            set => _yieldCurveChart.SetIsGraphAllModeAsync(value);
        }
        public IEnumerable<string> IdentifierTypes => _identifierTypes.Value;

        public IdWidgetType WidgetType => IdWidgetType.Standard;

        public YieldCurveTopToolbarViewModel(YieldCurveChartProxy chart,
                                    EngineProxy engine, ChartlistEngineProxy clEngine, IServiceProvider services)
            : base(chart, engine, clEngine, services)
        {
            _yieldCurveChart = chart;

            // Converts the chart's PrimaryIdentifiersState into an IdentifierCollection for
            // display; IdentifierTypes below likewise projects ChartTypeBehavior to its
            // PrimaryIdentifierTypes.
            _primaryIdentifiers = TransformProperty<IdentifiersState, IdentifierCollection>("PrimaryIdentifiers", _yieldCurveChart, nameof(_yieldCurveChart.PrimaryIdentifiersState), IdentifierCollection.IdentifierStateToCollection);
            _isGraphAllMode = BindProperty<bool>(nameof(IsGraphAllMode), _yieldCurveChart, nameof(_yieldCurveChart.IsGraphAllMode));

            // Pairs the transformed identifiers with a change handler, so edits made through the
            // binding are pushed back to the chart instead of being kept only in this view model.
            _primaryIdentifiersBinding = BoundSynchronousProperty.Create(_primaryIdentifiers, OnPrimaryIdentifiersChanged);
            _identifierTypes = TransformProperty<ChartBehavior, IEnumerable<string>>(nameof(IdentifierTypes), chart, nameof(chart.ChartTypeBehavior), behavior => behavior.PrimaryIdentifierTypes);
        }

        private void OnPrimaryIdentifiersChanged(IdentifierCollection idColl)
        {
            // Converts the collection back to IdentifiersState, the reverse of
            // IdentifierStateToCollection, before the asynchronous update, completing the round
            // trip from proxy to toolbar and back.
            _yieldCurveChart.SetPrimaryIdentifiersStateAsync(idColl.ToIdentifiersState());
        }
    }
}
