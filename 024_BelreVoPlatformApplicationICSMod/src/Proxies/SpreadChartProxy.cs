/*
 * Proxies a spread chart: it binds the primary identifiers state and the spread option, and keeps
 * a UI-side collection of comparison benchmarks refreshed from the model. Writes go through
 * ChartDirtyActionOnModelThread. The constructor schedules a first benchmark recompute on the
 * model thread. Only after EnsureInitializedAsync completes does it hook BenchmarkTickersChanged
 * so later ticker changes trigger a recompute.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;

    using Core;
    using General;
    using Model.Benchmarks;

    /// <summary>
    /// Exposes interaction with a view.
    /// </summary>
    public sealed class SpreadChartProxy : ChartProxy
    {
        #region Private Fields
        private readonly ICS_SpreadChart _chart;
        private readonly BoundProperty<SpreadOption> _spreadOption;
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
        private readonly ObservableCollectionProperty<BenchmarkIdentifierInfo> _comparisonBenchmarks;
        #endregion

        #region Public Properties
        public IEnumerable<string> PrimaryTickers => this._primaryIdentifiersState.Value.Identifiers;

        /// <summary>
        /// Takes the first active identifier, or string.Empty when there is none, so callers never
        /// get null from this property.
        /// </summary>
        public string SelectedPrimaryTicker => this._primaryIdentifiersState.Value.ActiveIdentifiers.FirstOrDefault() ?? string.Empty;
        #endregion

        #region Public Properties
        public const string SpreadOptionPropertyName = "SpreadOption";
        public SpreadOption SpreadOption => this._spreadOption.Value;

        public override IdentifiersState PrimaryIdentifiersState => this._primaryIdentifiersState.Value;

        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="SpreadChartProxy"/> class.
        /// </summary>
        /// <param name="chart">The represented model object.</param>
        /// <param name="coordinator">Coordinator instance.</param>
        /// <param name="proxyFactory">Model proxy factory.</param>
        public SpreadChartProxy(ICS_SpreadChart chart, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(chart, coordinator, proxyFactory)
        {
            this._chart = chart;

            this._primaryIdentifiersState = BindProperty<IdentifiersState>(ICS_SpreadChart.PrimaryIdentifiersStatePropertyName, chart);
            // Maps this proxy's SpreadOption name onto the model's own property name constant.
            this._spreadOption = BindProperty<SpreadOption>(SpreadOptionPropertyName, chart, ICS_SpreadChart.SpreadOptionPropertyName);
            this._comparisonBenchmarks = CreateCollection<BenchmarkIdentifierInfo>(ICS_SpreadChart.ComparisonBenchmarksPropertyName);

            // The first population does not wait for initialization; it only needs the model
            // thread.
            this.Coordinator.ScheduleOnModel(OnRecomputeBenchmarksNeeded, TaskCreationOptions.None);
            // If initialization faults or is cancelled, the change handler is never attached and
            // the benchmarks stay as first computed.
            coordinator.ContinueOnUI(this.EnsureInitializedAsync(), this.OnInitialization, TaskContinuationOptions.OnlyOnRanToCompletion);
        }
        #endregion

        #region Initializations and Updates
        private void OnInitialization()
        {
            this.HookUpUpdateOnChangeEvents();
        }

        private void HookUpUpdateOnChangeEvents()
        {
            // Subscribed with an anonymous lambda, so it cannot be unsubscribed later.
            this._chart.BenchmarkTickersChanged += (s, e) => { this.OnRecomputeBenchmarksNeeded(); };
        }

        #endregion

        public NotifyingReadOnlyObservableCollection<BenchmarkIdentifierInfo> ComparisonBenchmarks => 
            this._comparisonBenchmarks.Value;

        #region Public Functions
        /// <summary>
        /// Sets the relative benchmarks on the chart.
        /// </summary>
        /// <param name="benchmarks">IEnumerable of BenchmarkIdentifierInfo.</param>
        /// <param name="removalType">Tickers Changed Removal Type.</param>
        public Task SetRelativeBenchmarksAsync(IEnumerable<BenchmarkIdentifierInfo> benchmarks, TickersChangedRemovalType removalType)
        {
            return this.ChartDirtyActionOnModelThread(() =>
            {
                this._chart.SetRelativeBenchmarks(benchmarks);
            });
        }
        #endregion

        #region Model Executed Calculations
        private void OnRecomputeBenchmarksNeeded()
        {
            // Must run on the model thread, because it reads the chart's benchmarks directly.
            this.Coordinator.VerifyModelAccess();

            // Clone of the benchmarks for thread safety.
            var benchmarks = this._chart.RelativeBenchmarks.Select(b => b.Clone()).ToArray();

            // Publishes only when every benchmark is resolved; otherwise the UI collection keeps
            // its previous contents. An empty list passes All, so the collection is reset to
            // empty.
            if (benchmarks.All(x => x.IsResolved))
            {
                this.Coordinator.ScheduleOnUI(() =>
                {
                    // Replaces the whole UI collection with the cloned array on the UI thread.
                    this._comparisonBenchmarks.Reset(benchmarks);
                }, TaskCreationOptions.None);
            }
        }
        #endregion

        public Task SetSpreadOptionAsync(SpreadOption newOption)
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                // Skips SetSpreadOption when the option is unchanged; the call still goes through
                // ChartDirtyActionOnModelThread.
                if (_chart.SpreadOption == newOption)
                    return;
                _chart.SetSpreadOption(newOption);
            });
        }
    }
}
