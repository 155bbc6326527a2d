using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Yield curve chart proxy
    /// </summary>
    public sealed class YieldCurveChartProxy : ChartProxy
    {
        /// <summary>
        /// Yield curve chart
        /// </summary>
        private readonly YieldCurveChart _yieldCurveChart;

        /// <summary>
        /// Yield Curve Chart label
        /// </summary>
        private readonly BoundProperty<string> _yieldCurveLabel;

        /// <summary>
        /// The chart's label of its yield curves (their primary identifiers), which the plot's top
        /// label shows.
        /// </summary>
        public string YieldCurveLabel => _yieldCurveLabel.Value;

        /// <summary>
        /// The primary identifiers state
        /// </summary>
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;

        /// <summary>
        /// Yield Curve x axis property name
        /// </summary>
        public const string XAxisStatePropertyName = "XAxisState";

        /// <summary>
        /// The x axis state in terms of currency
        /// </summary>
        private readonly BoundProperty<YieldCurveXAxisState> _xAxisState;

        /// <summary>
        /// Yield curve chart proxy constructor
        /// </summary>
        /// <param name="chart">yield curve chart model</param>
        /// <param name="coordinator">coordinator</param>
        /// <param name="proxyFactory">Proxy factory</param>
        public YieldCurveChartProxy(YieldCurveChart chart, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(chart, coordinator, proxyFactory)
        {
            // The model is kept so update and spread-plot requests can run against it on the model
            // thread.
            _yieldCurveChart = chart;

            // Bind to model properties
            _primaryIdentifiersState = BindProperty<IdentifiersState>("PrimaryIdentifiersState", _yieldCurveChart);
            // The x axis name comes from the public constant, so bindings that refer to it by name
            // keep matching.
            _xAxisState = BindProperty<YieldCurveXAxisState>(XAxisStatePropertyName, _yieldCurveChart);

            _yieldCurveLabel = BindProperty<string>("YieldCurveLabel", _yieldCurveChart);

            //Additional Events
            _yieldCurveChart.IDManager.NonPrimaryGraphedTickersChanged += OnNonPrimaryGraphedTickersChanged;
            // Leaving graph-all mode needs its own check, because a single primary identifier
            // shows differently than several.
            _isGraphAllMode.ValueChanged += (_, __) => OnGraphAllModeChanged();

            // The primary-identifiers hook waits until initialization has run to completion; a
            // faulted or cancelled start never attaches it, so identifier changes would then not
            // trigger an update.
            coordinator.ContinueOnUI(EnsureInitializedAsync(), OnInitialization, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Adds a new plot to the YieldCurve Chart displaying only the x-axis spread data
        /// </summary>
        public Task AddSpreadPlotAsync()
        {
            // The spread plot is added and then the chart updated inside one operation, so no
            // redraw sees the new plot before it has data.
            return ChartDirtyActionOnOperation(() => { _yieldCurveChart.AddSpreadPlot(); _yieldCurveChart.Update(); },
                OperationBehavior.LongRunning | OperationBehavior.StateVolatile, "Adding Spread Plot");
        }

        /// <summary>
        /// On initialization
        /// </summary>
        private void OnInitialization()
        {
            // This runs on the UI thread only after initialization has finished, so changes made
            // while the chart loads do not each start an update.
            HookUpUpdateOnChangeEvents();
        }

        /// <summary>
        /// Determine what properties need to trigger an update when they change
        /// </summary>
        private void HookUpUpdateOnChangeEvents()
        {
            // The update task is not awaited, so a failing update does not reach this handler.
            _primaryIdentifiersState.ValueChanged += (_, __) => UpdateAsync();
        }

        /// <summary>
        /// Primary Indentifiers State
        /// </summary>
        public override IdentifiersState PrimaryIdentifiersState
        {
            get { return _primaryIdentifiersState.Value; }
        }

        /// <summary>
        /// Raised when the non-primary graphed tickers change
        /// </summary>
        /// <param name="sender">sender</param>
        /// <param name="args">tickers changed event args</param>
        private void OnNonPrimaryGraphedTickersChanged(object sender, TickersChangedEventArgs args)
        {
            // If nothing changed, then just return
            if (!args.TickersAdded.Any() && !args.TickersRemoved.Any())
                return;
            // A change event with empty added and removed lists returns above without starting an
            // update.
            UpdateAsync();
        }

        /// <summary>
        /// called when the graph all mode changes to off - update if only one id and more than one right now
        /// </summary>
        private void OnGraphAllModeChanged()
        {
            // Only the switch to off matters here; switching on returns at once.
            if (IsGraphAllMode) return;

            // With exactly one primary identifier the chart has to redraw it alone; with several,
            // nothing is done here.
            if (PrimaryIdentifiersState.Identifiers.Count() == 1)
                UpdateAsync();
        }

        /// <summary>
        /// used to get the curves plot
        /// </summary>
        public PlotProxy CurvesPlot
        {
            // The curves plot is taken to be the first plot; with no plots this is null.
            get { return PlotProxies.FirstOrDefault(); }
        }

        /// <summary>
        /// Retrieves the time series identifier for the given x-value
        /// </summary>
        /// <param name="seriesProxy">series proxy</param>
        /// <param name="index">the point index</param>
        /// <returns>time series identifier</returns>
        public Task<string> GetTimeSeriesIdentifierAsync(SeriesProxy seriesProxy, int index)
        {
            // Index is not checked here and is passed on to the model as given.
            Contract.Requires(seriesProxy != null);

            // The lookup runs on the model thread, so the caller must await the task rather than
            // read the model from the UI thread.
            Task<string> task = Coordinator.ScheduleOnModel(
                () => _yieldCurveChart.GetTimeSeriesIdentifier(seriesProxy.Model as ICS_Series, index),
                TaskCreationOptions.None);

            // If the series model is not an ICS_Series the model call receives null.
            return task;
        }

        /// <summary>
        /// XAxis State
        /// </summary>
        public YieldCurveXAxisState XAxisState
        {
            get { return _xAxisState.Value; }
        }
    }
}
