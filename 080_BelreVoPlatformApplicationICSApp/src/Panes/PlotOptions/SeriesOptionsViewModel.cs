/*
 * Backs the options pane for one chart series. It reads and writes the series' SeriesValue
 * attribute through the chart wrapper, tracks the chart-type behavior to decide whether advanced
 * options are offered, and builds item option view models for the primary series and each of its
 * comparison series. The constructor binds these properties, schedules OnInitialized on the UI
 * thread once the behavior binding has initialized, and calls Refresh, which rebuilds the item
 * options and subscribes to their changes. ApplyCoreAsync later pushes changed flags, technical
 * parameters and each item's own options back to the series model as one combined task.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class SeriesOptionsViewModel : SeriesBaseOptionsViewModel
    {
        public const string InGroupParameterManagerProperty = "InGroupParameterManagerProperty";

        private readonly SeriesProxy _Series;

        private readonly BoundProperty<SeriesBehavior> _chartTypeOptions;
        /// <summary>
        /// True only when the chart's ChartTypeBehavior is non-null and allows toggling series
        /// values; it is recomputed from the chart proxy.
        /// </summary>
        private readonly TransformedProperty<ChartBehavior, bool> _supportsShowSeriesValues;
        private readonly ObservableProperty<bool> _showSeriesValues;
        /// <summary>
        /// Visible when the technical parameter manager's watched flag is false and the series has
        /// at least one technical parameter.
        /// </summary>
        private readonly TransformedProperty<bool, bool> _technicalParametersVisible;

        /// <summary>
        /// Gets a value indicating whether this chart supports showing series values.
        /// </summary>
        public bool SupportsShowSeriesValues
        {
            get { return _supportsShowSeriesValues.Value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this chart should show values of the series.
        /// </summary>
        public bool ShowSeriesValues
        {
            get { return _showSeriesValues.Value; }
            set
            {
                _showSeriesValues.Value = value;
                
                var chart = Services.GetServiceOrThrow<IChartWrapper>();
                // Attribute writes happen between BeginGetCheckpoint and EndGetCheckpoint so the
                // resulting checkpoint XML records them. The same flag goes to the primary series
                // and to every comparison series, which keeps them consistent.
                var checkpoint = chart.BeginGetCheckpoint();
                chart.SetAttribute(_Series.Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, "SeriesValue", value);
                foreach (var series in GetComparisonSeries())
                {
                    chart.SetAttribute(series.Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, "SeriesValue", value);
                }
                chart.EndGetCheckpoint(checkpoint);
                // The recorded checkpoint is parsed and merged into the chart proxy's state
                // (second argument true), and then the chart is redrawn.
                var stateParser = new ChartStateCheckpointParser(checkpoint.CheckpointXML);
                _Chart.ApplyChangesFromCheckPointAsync(stateParser, true /*merge*/);
                chart.Refresh();
            }
        }

        public SeriesBehavior ChartTypeBehavior
        {
            get { return _chartTypeOptions.Value; }
        }

        public SeriesOptionsViewModel(IServiceProvider services, ChartProxy chart, SeriesProxy series)
            : base(services, chart)
        {
            // A null series throws ArgumentNullException before any binding is made.
            if (series == null)
                throw new ArgumentNullException("series");

            _Series = series;
            _chartTypeOptions = BindProperty<SeriesBehavior>("ChartTypeBehavior", _Series);

            // The initial value is read straight from the chart's SeriesValue attribute, and
            // OnInitialized reads it again once the behavior binding is ready.
            var showSeriesValues = Services.GetServiceOrThrow<IChartWrapper>().GetAttribute<bool>(_Series.Name, BelreVo.Interop.WelleDorUnicode.GetFlags.GET_NO_FLAGS, "SeriesValue");
            _showSeriesValues = CreateProperty("ShowSeriesValues", showSeriesValues);

            _supportsShowSeriesValues = TransformProperty("SupportsShowSeriesValues", chart,
                (ChartBehavior behavior) => behavior != null && behavior.CanToggleShowSeriesValues, "ChartTypeBehavior");
            // Each change of the series' chart-type behavior re-evaluates whether advanced options
            // are offered.
            _chartTypeOptions.ValueChanged += (_, __) => OnChartTypeOptionsChange();
            _technicalParametersVisible = TransformProperty("HasGroupParameterManagerProperty", series.SeriesTechnicalParameterManager,
                (bool has) => !has && series.SeriesTechnicalParameterManager.TechnicalParameters.Any());

            // Visibility is captured once here. When it changes, OnGroupTechnicalParameterChanged
            // replaces this view model.
            TechnicalParameterOptions = new TechnicalParametersOptionsViewModel(services, _technicalParametersVisible.Value, series.SeriesTechnicalParameterManager.TechnicalParameters);

            // OnInitialized runs on the UI only if the behavior binding's initialization task ran
            // to completion; a faulted or cancelled task skips it.
            services.GetService<ICoordinator>().ContinueOnUI(_chartTypeOptions.EnsureInitializedAsync(),
                OnInitialized, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            _technicalParametersVisible.ValueChanged += (_, __) => OnGroupTechnicalParameterChanged();
            Refresh();
        }

        /// <summary>
        /// Re-syncs the SeriesValue flag, recomputes SupportsAdvancedOptions and refreshes the
        /// chart after the behavior binding has loaded.
        /// </summary>
        private void OnInitialized()
        {
            var chartWrapper = Services.GetServiceOrThrow<IChartWrapper>();
            var showSeriesValues = chartWrapper.GetAttribute<bool>(_Series.Name, BelreVo.Interop.WelleDorUnicode.GetFlags.GET_NO_FLAGS, "SeriesValue");
            _showSeriesValues.Value = showSeriesValues;
            OnChartTypeOptionsChange();
            chartWrapper.Refresh();
        }

        public void OnChartTypeOptionsChange()
        {
            SupportsAdvancedOptions = GetSupportsAdvancedOptions();
        }

        /// <summary>
        /// By default, advanced options follow the series' UserCanModifyDataModeSettings flag;
        /// derived types can override this.
        /// </summary>
        protected virtual bool GetSupportsAdvancedOptions()
        {
            return _Series.UserCanModifyDataModeSettings;
        }

        protected override void RefreshCore()
        {
            // Detaches from the previous item view models before replacing them, so discarded
            // instances no longer trigger OnOptionChanged.
            if (PrimaryItemOptions != null)
                PrimaryItemOptions.PropertyChanged -= OnItemOptionsChanged;
            ComparisonItemOptions.ForEach(i => i.PropertyChanged -= OnItemOptionsChanged);

            IsComparable = _Series.IsComparable;
            IsIndexable = _Series.IsIndexable;
            IsRelable = _Series.IsRelable;
            // Comparison support mirrors the series' IsComparable flag at refresh time.
            SupportsComparison = IsComparable;
            PrimaryItemOptions = new PrimarySeriesItemOptionsViewModel(Services, _Series, _Chart);

            // This must follow the assignment of PrimaryItemOptions, since
            // CreateComparisonItemOptions casts it and passes it to each comparison item.
            ComparisonItemOptions = CreateComparisonItemOptions();

            // Selection returns to the primary series after every refresh.
            SelectedItemOptions = PrimaryItemOptions;

            PrimaryItemOptions.PropertyChanged += OnItemOptionsChanged;
            ComparisonItemOptions.ForEach(i => i.PropertyChanged += OnItemOptionsChanged);
        }

        private IEnumerable<CompSeriesProxy> GetComparisonSeries()
        {
            return _Series.GetComparisonSeries();
        }

        private IEnumerable<SeriesBaseItemOptionsViewModel> CreateComparisonItemOptions()
        {
            var primaryItemOptions = (PrimarySeriesItemOptionsViewModel)PrimaryItemOptions;
            return GetComparisonSeries().Select(s => new ComparisonSeriesItemOptionsViewModel(Services, s, _Chart, primaryItemOptions)).Cast<SeriesBaseItemOptionsViewModel>();
        }

        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            var tasks = new List<System.Threading.Tasks.Task>();

            // Flags are written only when advanced options are supported, and each one only if it
            // differs from the model. For example, toggling just IsIndexable adds a single
            // SetIsIndexableAsync task.
            if (SupportsAdvancedOptions)
            {
                if (IsComparable != _Series.IsComparable)
                {
                    tasks.Add(_Series.SetIsComparableAsync(IsComparable));
                }
                if (IsIndexable != _Series.IsIndexable)
                {
                    tasks.Add(_Series.SetIsIndexableAsync(IsIndexable));
                }
                if (IsRelable != _Series.IsRelable)
                {
                    tasks.Add(_Series.SetIsRelableAsync(IsRelable));
                }
                if (IsHideInRelAndInd != _Series.IsHideInRelAndInd)
                {
                    tasks.Add(_Series.SetIsHideInRelAndIndAsync(IsHideInRelAndInd));
                }
            }
            // Technical parameters are always sent in full; a repeated key would make
            // Dictionary.Add throw ArgumentException.
            Dictionary<string, string> technicalParameters = new Dictionary<string, string>();
            foreach (TechnicalParameterDisplayObject parameter in TechnicalParameterOptions.TechnicalParameters)
            {
                technicalParameters.Add(parameter.Key, parameter.Value);
            }
            tasks.Add(_Series.SetTechnicalParametersAsync(technicalParameters));

            // Primary options always apply, while comparison items apply only when
            // SupportsComparison is true. All tasks are combined into one.
            tasks.Add(PrimaryItemOptions.ApplyAsync());
            if (SupportsComparison)
                tasks.AddRange(ComparisonItemOptions.Select(c => c.ApplyAsync()));
            return Tasks.WhenAll(tasks.ToArray());
        }

        private void OnItemOptionsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            OnOptionChanged();
        }

        /// <summary>
        /// Builds a new technical parameter view model with the current visibility instead of
        /// updating the existing one.
        /// </summary>
        private void OnGroupTechnicalParameterChanged()
        {
            TechnicalParameterOptions = new TechnicalParametersOptionsViewModel(Services, _technicalParametersVisible.Value, _Series.SeriesTechnicalParameterManager.TechnicalParameters);
        }
    }
}
