/*
 * Drives a yield curve chart: an identifier manager supplies the primary, active and comparison
 * tickers, and its events update each plot's ticker, the spread plots, the x-axis state and the
 * chart label. The first plot in Plots is treated as the curves plot, and its series feed the
 * tenor axis, which in turn feeds the published x-axis state. Each spread plot has a
 * YieldCurveSpreadPlotOverlord whose spread mode is reapplied whenever the curves, comparisons or
 * active ticker change. During each update, UpdateStarted queues a one-time units request for the
 * primary ticker, and UpdateFinished caches the result and refreshes the x-axis state and the
 * crosshair tooltips. Template load and save go through YieldCurveTemplatizer, and saving edits
 * the chart XML, then puts it back afterwards.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.Serialization;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
    public class YieldCurveChart : ICS_Chart, IYieldCurvesOwner
    {
        private static readonly VersionInfo BaseTemplateVersion = new VersionInfo(6, 9, 0);

        /// <summary>
        /// Mirrors the drawing tools manager's "ActiveDrawingTools" collection, so any change to
        /// the active tools re-evaluates the crosshair tooltip.
        /// </summary>
        private readonly BoundCollectionProperty<DrawingTools> _activeDrawingTools;
        public const string PrimaryActiveIdentifierPropertyName = "PrimaryActiveIdentifier";
        public const string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";
        private const string CurvesPlotPropertyName = "CurvesPlot";
        public const string XAxisStatePropertyName = "XAxisState";
        /// <summary>
        /// Bound to the identifier manager's property of the same meaning, so reading it always
        /// gives the manager's current value.
        /// </summary>
        private readonly BoundProperty<string> _primaryActiveIdentifier;
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
        /// <summary>
        /// One overlord per spread plot, matched to its plot through Serf; DeletePlot drops the
        /// entries whose Serf has the deleted plot's name.
        /// </summary>
        private readonly IList<YieldCurveSpreadPlotOverlord> _spreadPlotOverlords;
        /// <summary>
        /// Recomputed as the first entry of Plots whenever the Plots collection changes; null while
        /// there are no plots.
        /// </summary>
        private readonly ComputedProperty<ICS_Plot> _curvesPlot;
        /// <summary>
        /// Pairs the curves plot name with the tenor labels read from the tenor axis;
        /// UpdateXAxisState rebuilds it.
        /// </summary>
        private readonly ObservableProperty<YieldCurveXAxisState> _xAxisState;
        private TenorAxis _tenorAxis;
        /// <summary>
        /// Yield unit per ticker; UpdateStarted only queries tickers that have no entry yet, so
        /// each ticker is looked up once.
        /// </summary>
        private readonly Dictionary<string, YieldUnit> _unitsPerTicker = new Dictionary<string, YieldUnit>();
        /// <summary>
        /// Non-null only between an UpdateStarted that queued a units request and the
        /// UpdateFinished that consumes it.
        /// </summary>
        private FqlRequest _tickerToYieldUnitRequest;
        private const string MultipleCurvesTitle = "Multiple Curves";
        private readonly ObservableProperty<string> _yieldCurveLabel;
        public const string YieldCurveLabelPropertyName = "YieldCurveLabel";

        /// <summary>
        /// Set when the crosshair tooltip was cleared for lack of valid data or the spread mode
        /// changed; UpdateFinished resets it after pushing a fresh tooltip.
        /// </summary>
        private bool _tooltipsInvalid;

        public YieldCurveChart(ICS_State state, DocumentInfo docInfo, IList<string> attrs, string label, PluginDispatcher dispatcher)
            : base(state, docInfo, attrs, label, dispatcher)
        {
            // This must be before any properties that bind to the IDManager (init order).
            IDManager = new YieldCurveChartIdentifierManager(_state, state.ServiceProvider, () =>
                {
                    // If no ISymbolService is registered, the callback handed to the identifier
                    // manager does nothing.
                    var symbolSvc = _state.ServiceProvider.GetService<ISymbolService>();
                    if (symbolSvc != null)
                    {
                        symbolSvc.ExportPreviousChartIdentifierState(this);
                    }
                });

            // Listen to Graphed Primary Identifiers
            IDManager.PrimaryIdentifiersChanged += OnPrimaryIdentifiersChanged;

            // Listen to Active Identifiers
            IDManager.PrimaryActiveIdentifiersChanged += OnPrimaryActiveIdentifiersChanged;

            // Listen to Traveling Primary Identifiers
            IDManager.PreviewPrimaryIdentifiersStateChanged += OnPrimaryPreviewIdentifiersStateChanged;

            // Listen to Comparison Tickers changed event
            IDManager.NonPrimaryGraphedTickersChanged += OnComparisonIdentifiersChanged;

            _yieldCurveLabel = CreateProperty<string>(YieldCurveLabelPropertyName, string.Empty);

            // The dependency on the Plots collection below makes this recompute on add or remove,
            // which raises ValueChanged and rewires the new curves plot.
            _curvesPlot = ComputeProperty(CurvesPlotPropertyName, GetCurvesPlotFromCollection);
            _curvesPlot.AddCollectionDependency(this, PlotsPropertyName);

            _primaryIdentifiersState = BindProperty<IdentifiersState>(
                PrimaryIdentifiersStatePropertyName,
                IDManager,
                YieldCurveChartIdentifierManager.PrimaryIdentifiersStatePropertyName);
            _primaryActiveIdentifier = BindProperty<string>(
                PrimaryActiveIdentifierPropertyName,
                IDManager,
                YieldCurveChartIdentifierManager.PrimaryActiveIdentifierPropertyName);

            _spreadPlotOverlords = new List<YieldCurveSpreadPlotOverlord>();

            // Subscribed after the computed property exists; each new curves plot gets its
            // handlers and tenor store here.
            _curvesPlot.ValueChanged += CurvesPlotOnValueChanged;

            _tenorAxis = (TenorAxis)AxisFactory.GetOrCreate(XAxisType.Tenor);
            // Starts with the plot name "PLOT000" and no tenor labels; UpdateXAxisState replaces
            // it once a plot exists.
            _xAxisState = CreateProperty(XAxisStatePropertyName, new YieldCurveXAxisState("PLOT000", Enumerable.Empty<KeyValuePair<string, int>>()));
            // Any series collection change also republishes the tenor labels, because the axis
            // tenors come from the series data.
            SeriesCollectionUpdated += UpdateXAxisState;

            _activeDrawingTools = BindCollection<DrawingTools>("ActiveDrawingTools", GetDrawingToolsManager());
            _activeDrawingTools.CollectionChanged += OnDrawingToolsChanged;
        }

        /// <summary>
        /// UpdateCrosshairMessage returns true only when valid data exists and the tooltips were
        /// marked invalid. The manual refresh therefore runs only with crosshairs active, stale
        /// tooltips and data to show. The flag is not reset here; UpdateFinished does that.
        /// </summary>
        private void OnDrawingToolsChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // update tooltip message
            var tooltipsUpdated = UpdateCrosshairMessage();

            if (_activeDrawingTools.Contains(DrawingTools.Crosshairs) && _tooltipsInvalid && tooltipsUpdated)
            {
                // Update the plot's crosshairs tooltip manually since the data callback registration occurs too early - after the manager has removed crosshairs (BUG 623385 - Tooltips are not displayed on crosshairs)
                _state.GetStyleset().UpdateCrosshairsTooltip();
            }
        }

        /// <summary>
        /// Unhooks the drawing tools handler before the base disconnect, so tool changes no longer
        /// reach a chart being torn down.
        /// </summary>
        public override void DisconnectEvents()
        {
            _activeDrawingTools.CollectionChanged -= OnDrawingToolsChanged;
            base.DisconnectEvents();
        }

        private ICS_Plot GetCurvesPlotFromCollection()
        {
            return Plots.FirstOrDefault();
        }

        public override string AlignmentAxisDescription()
        {
            return "Maturity";
        }

        /// <summary>
        /// Runs for every new curves plot value. It hooks series changes and StartDate changes to
        /// spread recalculation, loads the plot's tenors into the axis, then republishes the x-axis
        /// state. A null value (no plots) is ignored.
        /// </summary>
        private void CurvesPlotOnValueChanged(object sender, ValueChangedEventArgs<ICS_Plot> valueChangedEventArgs)
        {
            if (CurvesPlot != null)
            {
                CurvesPlot.OnSeriesCollectionChange += (_, __) => OnCurvesPlotSeriesChanged();

                CurvesPlot.Series.RegisterItemPropertyChangedHandler(StartDatePropertyName, (_, __) =>
                    {
                        // Since we rely on the left boundary to come from the Curves Plot series, when a member is added / removed from the
                        // Curves collection - we need to update the policy.
                        ReapplyCurrentSpreadMode();
                    });

                var yieldCurveTenorStore = new YieldCurveTenorStore(CurvesPlot);
                _tenorAxis.ApplyTenorStore(yieldCurveTenorStore);

                UpdateXAxisState();
            }
        }

        /// <summary>
        /// Skipped when no spread plots exist, since then there is nothing to recalculate.
        /// </summary>
        private void OnCurvesPlotSeriesChanged()
        {
            if (SpreadPlotOverlords.Any())
            {
                // Notify that the curves have changed - based on that fact, each overlord will recalculate the spread series.
                ReapplyCurrentSpreadMode();

                // no call on Draw interval so we call here
                Update();
            }
        }

        /// <summary>
        /// Graph-all mode gives every overlord a new BaseCurve; otherwise each gets a new
        /// SpreadFromEarliest. The label then switches between the multiple-curves title and the
        /// active ticker's company name.
        /// </summary>
        public override void SetIsGraphAllMode(bool isGraphAllMode)
        {
            IDManager.IsGraphAllMode = isGraphAllMode;

            foreach (var overlord in _spreadPlotOverlords)
            {
                SpreadMode mode = isGraphAllMode ? (SpreadMode)new BaseCurve() : new SpreadFromEarliest();
                overlord.SpreadMode = mode;
            }

            UpdateYieldCurveLabel();
        }

        public YieldCurveXAxisState XAxisState
        {
            get
            {
                return _xAxisState.Value;
            }
            set
            {
                _xAxisState.Value = value;
            }
        }

        /// <summary>
        /// With no plots the previous state is kept. The first plot is the same plot that
        /// CurvesPlot resolves to, so the state always names the curves plot.
        /// </summary>
        private void UpdateXAxisState()
        {
            if (!Plots.Any())
            {
                return;
            }

            var curvesPlotName = Plots.First().Name;
            var tenorLabels = _tenorAxis.GetTenorLabels();
            XAxisState = new YieldCurveXAxisState(curvesPlotName, tenorLabels);
        }

        public IList<YieldCurveSpreadPlotOverlord> SpreadPlotOverlords
        {
            get
            {
                return _spreadPlotOverlords;
            }
        }

        /// <summary>
        /// First throws InvalidOperationException when no overlord's Serf is the plot; callers can
        /// check with IsSpreadPlot beforehand.
        /// </summary>
        public YieldCurveSpreadPlotOverlord GetSpreadPlotOverlord(ICS_Plot plot)
        {
            Contract.Requires(plot != null);
            var overlord = SpreadPlotOverlords.First(lord => lord.Serf == plot);
            return overlord;
        }

        public bool IsSpreadPlot(ICS_Plot plot)
        {
            Contract.Requires(plot != null);
            var overlord = SpreadPlotOverlords.Any(lord => lord.Serf == plot);
            return overlord;
        }

        /// <summary>
        /// The setter casts, so a non-null axis that is not a TenorAxis throws
        /// InvalidCastException.
        /// </summary>
        public override IXAxis XAxis
        {
            get
            {
                return _tenorAxis;
            }
            set
            {
                _tenorAxis = (TenorAxis)value;
            }
        }

        /// <summary>
        /// The single plot added here becomes the curves plot, because the computed property takes
        /// the first plot.
        /// </summary>
        public override void InitializeNewChart()
        {
            AddNewPlot("ICS Plot", true);
            BuildChart();
        }

        /// <summary>
        /// In graph-all mode each overlord is forced to BaseCurve before recalculating; otherwise
        /// it keeps its current mode and only recalculates.
        /// </summary>
        private void ReapplyCurrentSpreadMode()
        {
            foreach (var spreadPlotOverlord in _spreadPlotOverlords)
            {
                if (GetIsGraphAllMode())
                {
                    spreadPlotOverlord.SpreadMode = new BaseCurve();
                }

                spreadPlotOverlord.ReapplyCurrentSpreadMode();
            }
        }

        public override string PrimaryTicker
        {
            // Takes the first active identifier of the primary state, or an empty string when
            // there is none; this is what UpdateStarted keys the units cache on.
            get { return PrimaryIdentifiersState.ActiveIdentifiers.FirstOrDefault() ?? string.Empty; }
        }

        private void OnPrimaryPreviewIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e)
        {
            // Currently no reaction.
        }

        private void OnPrimaryIdentifiersChanged(object sender, IdentifiersChangedEventArgs e)
        {
            UpdateXAxisState();
            UpdateYieldCurveLabel();
        }

        /// <summary>
        /// Collects every ICS_Data under the curves plot's series. If none has valid data
        /// (including when there is no curves plot), it clears the tooltip, marks it invalid and
        /// returns false. Otherwise it returns the current invalid flag, meaning a refresh is due,
        /// and leaves the flag for the caller to reset.
        /// </summary>
        private bool UpdateCrosshairMessage()
        {
            var dataPoints = CurvesPlot == null
                ? Enumerable.Empty<ICS_Data>()
                : CurvesPlot.Series
                            .SelectMany(series => series.GetAllChildrenObjects())
                            .OfType<ICS_Data>();

            if (!dataPoints.Any(d => d.HasValidData()))
            {
                _state.GetStyleset().ClearCrosshairsTooltip();
                _tooltipsInvalid = true;
                return false;
            }
            return _tooltipsInvalid;
        }

        public Dictionary<string, YieldUnit> UnitsPerTicker
        {
            get { return _unitsPerTicker; }
        }

        /// <summary>
        /// Maps an axis tenor index to the matching point's position in this series, builds a time
        /// series formula for that position, and runs it through the data fetcher. The result is
        /// read right after Execute. Returns an empty string when the tenor is absent from the
        /// series or the result is NA or null.
        /// </summary>
        public string GetTimeSeriesIdentifier(ICS_Series yieldCurveSeries, int index)
        {
            Contract.Requires(yieldCurveSeries != null);
            Contract.Requires(index >= 0);

            var ydataIndex = GetSeriesTenorIndex(yieldCurveSeries.GetDefaultPrimaryDataSource().GetUnscaledDataPoints(), _tenorAxis, index);
            if (ydataIndex == (int)NA.Val)
            {
                return string.Empty;
            }

            var fql = FqlUtils.GetYieldCurveTimeSeriesFormula(yieldCurveSeries.GetYDataFqlForDecorating(), ydataIndex);
            var dataRequest = new DataRequestGroup();
            var fqlRequest = new FqlRequest(yieldCurveSeries.Ticker, fql);
            dataRequest.AddRequest(fqlRequest);
            yieldCurveSeries.State.DataFetcher.Execute(dataRequest);

            var dataResult = dataRequest.GetResult(fqlRequest);

            var res = dataResult.FirstOrDefault();

            if (res == NA.Val || res == null)
            {
                return string.Empty;
            }

            return res.ToString();
        }

        /// <summary>
        /// Returns the position in the series data, not on the axis. Example: axis tenors [0.25, 1,
        /// 5] with index 1 give tenor 1; series X values 0.25, 0.5, 1 give result 2. Index 3 or a
        /// tenor with no AlmostEqual match gives NA.Val cast to int.
        /// </summary>
        internal static int GetSeriesTenorIndex(IEnumerable<DataPoint> yieldCurveSeriesData, TenorAxis tenorAxis,
            int index)
        {
            Contract.Requires(index >= 0);
            Contract.Requires(yieldCurveSeriesData != null);

            var tenors = tenorAxis.GetTenors().ToList();

            if (index >= tenors.Count)
            {
                return (int)NA.Val;
            }

            var tenor = tenors[index];
            int result = (int)NA.Val;
            int te = 0;
            foreach (DataPoint p in yieldCurveSeriesData)
            {
                if (p.X.ValueAs<double>().AlmostEqual(tenor))
                {
                    result = te;
                    break;
                }
                te++;
            }

            return result;
        }

        /// <summary>
        /// Order matters: the global variable and the chart period are set before the plots take
        /// the new ticker, and currency, spread modes and label follow. Spread recalculation
        /// depends on the plots' new data sources.
        /// </summary>
        private void OnPrimaryActiveIdentifiersChanged(object sender, ActiveIdentifiersChangedEventArgs e)
        {
            var newActiveTicker = PrimaryActiveIdentifier;

            _state.SetGlobalVariable("varID", newActiveTicker);

            EnsureChartPeriodAndAutoFrequencyForCRD();

            foreach (var curvesPlotBase in Plots)
            {
                curvesPlotBase.SetTicker(newActiveTicker);
            }

            QueueUpdateDrawings();

            // raise events
            PrimaryActiveIdentifier = newActiveTicker;

            ResetCurrency();

            ReapplyCurrentSpreadMode();

            UpdateYieldCurveLabel();
        }

        /// <summary>
        /// Removals run before additions, so a ticker that is both removed and added ends up
        /// graphed.
        /// </summary>
        private void OnComparisonIdentifiersChanged(object sender, TickersChangedEventArgs eventArgs)
        {
            RemoveComps(eventArgs.TickersRemoved, refresh: true, removalType: eventArgs.RemovalType);
            AddComps(eventArgs.TickersAdded);

            // Setting new comps will change the default data source on the underlying series \ plots and will also change how we should recalculate the spread
            ReapplyCurrentSpreadMode();
        }

        internal ICS_Plot CurvesPlot
        {
            get
            {
                return _curvesPlot.Value;
            }
        }

        /// <summary>
        /// Spread modes are reapplied right away so the new plot and every other spread plot are
        /// recalculated against the current curves.
        /// </summary>
        internal ICS_Plot AddSpreadPlot()
        {
            var plot = AddNewPlot("Yield Curve Spread Plot", true);
            ReapplyCurrentSpreadMode();
            return plot;
        }

        /// <summary>
        /// Queues a units query only for a non-empty primary ticker not yet in the cache, and keeps
        /// the request so UpdateFinished can find its result in the same group.
        /// </summary>
        protected override void UpdateStarted(DataRequestGroup fqlRequests)
        {
            if (!string.IsNullOrEmpty(PrimaryTicker) && !_unitsPerTicker.ContainsKey(PrimaryTicker))
            {
                _tickerToYieldUnitRequest = new FqlRequest(PrimaryTicker, "ICS_YIELD_CURVE().units;");
                fqlRequests.AddRequest(_tickerToYieldUnitRequest);
            }
        }

        /// <summary>
        /// A result equal to "basis" in any case gives YieldUnit.Basis; anything else gives Yield.
        /// The request is cleared afterwards so later updates do not read it again. The tooltip is
        /// pushed only when UpdateCrosshairMessage reports valid data after an invalidation.
        /// </summary>
        protected override void UpdateFinished(DataRequestGroup fqlRequests)
        {
            if (_tickerToYieldUnitRequest != null)
            {
                var yieldUnitOutput = fqlRequests.GetResult(_tickerToYieldUnitRequest);
                var yieldUnit = YieldUnit.Yield;
                if (NaConvert.Convert<string>(yieldUnitOutput.FirstOrDefault()).Equals("basis", StringComparison.InvariantCultureIgnoreCase))
                {
                    yieldUnit = YieldUnit.Basis;
                }
                _unitsPerTicker.Add(_tickerToYieldUnitRequest.Ticker, yieldUnit);
                _tickerToYieldUnitRequest = null;
            }

            UpdateXAxisState();

            if (UpdateCrosshairMessage())
            {
                _state.GetStyleset().UpdateCrosshairsTooltip();
                _tooltipsInvalid = false;
            }
        }

        public override ChartType GetChartType()
        {
            return ChartType.YIELD_CURVE;
        }

        /// <summary>
        /// Also drops the overlord whose spread plot was deleted, so spread recalculation no longer
        /// visits it.
        /// </summary>
        internal override void DeletePlot(string plotName)
        {
            base.DeletePlot(plotName);
            _spreadPlotOverlords.RemoveWhere(overlord => overlord.Serf.Name == plotName);
        }

        public override bool SupportsZoomPlot()
        {
            return true;
        }

        /// <summary>
        /// The series id is the text after the last colon of the first selected object: "plot:S1"
        /// gives "S1", while no colon or a trailing colon gives an empty id. Returns false when no
        /// series is found or it is not removable. Otherwise the drawing tool with the series name
        /// is removed before the series itself.
        /// </summary>
        public override bool HandleDeleteKey()
		{
			var selectedObject = _state.GetChart()
									   .ObjectAction<string[]>("", default(ActionFlags), "GetSelectedObjectList", "")
									   .ToList()
									   .FirstOrDefault() ?? string.Empty;

			var seriesId = string.Empty;
			var lastColon = selectedObject.LastIndexOf(':');
			if (lastColon != -1)
			{
				seriesId = (lastColon != selectedObject.Length - 1) ? 
							selectedObject.Substring(lastColon + 1) : string.Empty;
			}

			var series = GetSeries(seriesId);
			if (series == null)
			{
				return false;
			}

			const bool removeDrawingTool = true;
			if (!series.GetDefaultSeriesInfo().Removable)
			{
				return false;
			}
			GetDrawingToolsManager().RemoveDrawingTool(series.Name);
			RemoveSeries(series.Name, removeDrawingTool, false);
			return true;
		} 
        public string PrimaryActiveIdentifier
        {
            get
            {
                return _primaryActiveIdentifier.Value;
            }
            private set
            {
                if (_primaryActiveIdentifier.Value != value)
                {
                    IDManager.PrimaryActiveIdentifier = value;
                }
            }
        }

        /// <summary>
        /// Typed view of the base manager; the constructor always assigns a
        /// YieldCurveChartIdentifierManager, so the cast holds.
        /// </summary>
        public YieldCurveChartIdentifierManager IDManager
        {
            get
            {
                return (YieldCurveChartIdentifierManager)base.IDManager;
            }
            private set
            {
                base.IDManager = value;
            }
        }

        public override IdentifiersState PrimaryIdentifiersState
        {
            get
            {
                return _primaryIdentifiersState.Value;
            }
        }

        /// <summary>
        /// This method orchestrates methods that determine and set identifier related
        /// properties in a specific sequence, assuming standalone identifier behavior.
        /// </summary>
        /// <param name="state">The identifiers state to initialize the chart with.</param>
        /// <param name="setTravellingIdentifiers">If true, sets the traveling identifiers (
        /// as well as the graphed) to the same state. Otherwise, the traveling
        /// identifier will retain its original state.</param>
        public override void SetPrimaryIdentifiersState(IdentifiersState state, bool setTravellingIdentifiers)
        {
            IDManager.SetPrimaryIdentifiersState(state, setTravellingIdentifiers);
        }

        /// <summary>
        /// Comparison series change the data sources that spreads are computed from, so spreads are
        /// recalculated when any comparison is graphed.
        /// </summary>
        protected override void UpdateCompSeries()
        {
            base.UpdateCompSeries();

            if (IDManager.NonPrimaryGraphedIdentifiers.Any())
            {
                ReapplyCurrentSpreadMode();
            }
        }

        /// <summary>
        /// Both state variables are "TRUE" for the duration of the using block while the template
        /// is built. The message is a BOF;ICS;1.0 line, one CSN line per comp, then EOF. Example:
        /// series S1 with comp C1 on ticker T gives "CSN;S1;C1;T;". The active plot and assay data
        /// are always empty.
        /// </summary>
        public override ExcelConnectData GetExcelConnectData()
        {
            var tempState = new Dictionary<string, string>
            {
                {"varCOMPARE_TO_TICKERS", "TRUE"},
                {"varBENCHMARK_TICKER", "TRUE"}
            };

            using (new TemporaryStateSetter(tempState, _state))
            {
                var template = GetTemplate(false, ChartingFeatureCollection.Empty);

                var activePlot = string.Empty;
                var activeAssayData = string.Empty;
                var msg = new StringBuilder();
                msg.AppendLine("BOF;ICS;1.0");
                foreach (var series in GetAllSeries())
                {
                    // Serialize Global Comps (Only)
                    if (series != null && series.GetComps().Count != 0)
                    {
                        foreach (var comp in series.GetComps())
                        {
                            msg.AppendFormat("CSN;{0};{1};{2};{3}", series.Name, comp.Name, comp.Ticker, Environment.NewLine);
                        }
                    }
                }
                msg.AppendLine("EOF");

                return new ExcelConnectData(template, activePlot, activeAssayData, msg.ToString());
            }
        }

        /// <summary>
        /// Returns false for empty XML. Name counters are reset before the templatizer adds plots
        /// and series, and comps and the chart build come before user annotations and crosshair
        /// styling.
        /// </summary>
        public override bool LoadTemplate(string xml_in, IChartStateSnapshot state, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate = false)
        {
            Contract.Requires(chartingFeatureCollection != null);

            if (string.IsNullOrEmpty(xml_in))
            {
                return false;
            }

            var templatizer = new YieldCurveTemplatizer(_state, this, xml_in, chartingFeatureCollection, isPrototypeTemplate);

            _state.ResetSeriesAndPlotNameCounters();
            templatizer.AddTemplateDataToChart();
            UpdateCompSeries();
            BuildChart(false);
            templatizer.AddUserAnnotationToChart();

            SetZoomEnabled(false, false);
            _state.GetStyleset().DoCrosshairStyling();
            _state.GetStyleset().UpdateCrosshairsTooltip();

            // Starts as true and is passed by ref, so the chart state can override it.
            var showGap = true;
            _state.StateImpl.TryGetBool("SHOW_GAP", ref showGap);
            ChangePlotGaps(showGap, false);

            RaiseSeriesCollectionUpdated();

            // Perform compatibility upgrades for older templates
            UpgradeLegacyTemplate(chartingFeatureCollection);

            // This fires the gap logic to pick up any gaps from the saved template. Simulates an "Update" without the overhead
            // of an update or a resize.
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());

            return true;
        }

        /// <summary>
        /// Runs only for templates without YieldCurveRealtimeFeature. It saves the first spread
        /// plot's mode and deletes that plot, rebuilds each plot-enumerable curve with the "Yield
        /// Curve" series behavior, then re-adds one spread plot with the saved mode. It throws if
        /// the series library lacks that behavior.
        /// </summary>
        private void UpgradeLegacyTemplate(ChartingFeatureCollection features)
        {
            ChartingFeature<YieldCurveRealtimeFeature> realtimeFeature;
            if (!features.TryGetFeature<YieldCurveRealtimeFeature>("YieldCurveRealtimeFeature", out realtimeFeature))
            {
                // Replicate the options (only) from the Spread Mode.
                var hasSpreadPlot = SpreadPlotOverlords.Any();
                SpreadMode spreadMode = null;
                if (hasSpreadPlot)
                {
                    var spreadSeries = SpreadPlotOverlords.First();
                    spreadMode = spreadSeries.SpreadMode;

                    // Forces collapse of the spread plot (to a series)
                    DeletePlot(spreadSeries.Serf.Name);
                }

                // ToList takes a snapshot first, because ReplaceSeries changes the collection
                // being walked.
                foreach (var series in _curvesPlot.Value
                                                  .GetAllChildrenObjects()
                                                  .OfType<ICS_Series>()
                                                  .Where(s => s.IsPlotEnumerable).ToList())
                {
                    SeriesBehavior curveBehavior;
                    if (!_state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>().TryGetSeries("Yield Curve", out curveBehavior))
                    {
                        throw new InvalidOperationException("The Series Library must support Yield Curve Type for this Yield Curve Chart.");
                    }
                    var curveInfo = new SeriesInfo(curveBehavior);
                    _curvesPlot.Value.ReplaceSeries(series, curveInfo, new List<string>());
                }

                if (hasSpreadPlot)
                {
                    AddSpreadPlot();
                    SpreadPlotOverlords.First().SpreadMode = spreadMode;
                }
            }
        }

        /// <summary>
        /// Returns null when no chart XML is available. Comps are re-added after the templatizer
        /// has read the XML, because preparing it removes them from the chart.
        /// </summary>
        protected override string GetTemplateImpl(bool wantValidAG, ChartingFeatureCollection chartingFeatureCollection)
        {
            var templateXml = GetPreppedXML(wantValidAG);
            if (string.IsNullOrEmpty(templateXml))
            {
                return null;
            }

            var templatizer = new YieldCurveTemplatizer(_state, this, templateXml, chartingFeatureCollection, false);
            var retval = templatizer.GetTemplateXml(wantValidAG);

            AddCompsToChart();
            return retval;
        }

        /// <summary>
        /// Keeps the chart's current XML so it can be restored. Both branches strip annotations
        /// before reading the XML and then request and process annotations again. The non-valid
        /// branch also removes comps and empties the x-axis state, so the saved XML carries no
        /// tenor labels, then corrects the XML.
        /// </summary>
        private string GetPreppedXML(bool wantValidActiveGraph)
        {
            string templateXml;

            var existingXml = _state.GetChart().ObjectAction<string>("", default(ActionFlags), "GetXMLString", "");
            if (string.IsNullOrEmpty(existingXml))
            {
                return string.Empty;
            }

            YieldCurveXAxisState existingXAxisState = XAxisState;
            if (wantValidActiveGraph)
            {
                var requests = new DataRequestGroup();
                RemoveAllAnnotations(false, false);
                templateXml = _state.GetChart().ObjectAction<string>("", default(ActionFlags), "GetXMLString", "");
                if (string.IsNullOrEmpty(templateXml))
                {
                    return string.Empty;
                }
                RequestAnnotationUpdate(requests, false);
                _state.DataFetcher.Execute(requests);
                ProcessAnnotationUpdate(requests);
            }
            else
            {
                var requests = new DataRequestGroup();
                RemoveAllAnnotations(false, false);

                RemoveCompsFromAlvatecChart();

                existingXAxisState = XAxisState;
                XAxisState = new YieldCurveXAxisState(string.Empty, Enumerable.Empty<KeyValuePair<string, int>>());
                templateXml = _state.GetChart().ObjectAction<string>("", default(ActionFlags), "GetXMLString", "");
                if (string.IsNullOrEmpty(templateXml))
                {
                    return string.Empty;
                }

                templateXml = CorrectAlvatecChartXmlWithMissingAlvatecChartSeriesChildren(templateXml);

                RequestAnnotationUpdate(requests, false);
                _state.DataFetcher.Execute(requests);

                ProcessAnnotationUpdate(requests);
            }

            // Since we modified the Chart's xml and annotations we need to restore our original xml and annotations.
            if (!UpdateWhenAlvatecChartXmlRequiresCorrectionDueToMissingAlvatecChartSeriesChildren(existingXml))
            {
                _state.GetChart().ObjectAction("", default(ActionFlags), "SetXMLString", existingXml);
                // Refresh the chart and update our data tables after restoring the original fdsChart xml (BUG 561338 - 'Band Only' chart constituents are missing in the Available Data menu).
                _state.GetChart().Refresh();
                RaiseReplaceAllDataPoints();
            }
            else
            {
                // Need to ensure we restore YC label
                XAxisState = existingXAxisState;
            }

            return templateXml;
        }

        /// <summary>
        /// Graph-all shows "Multiple Curves"; otherwise the label is the company name the ticker
        /// metadata cache holds for the active identifier.
        /// </summary>
        private void UpdateYieldCurveLabel()
        {
            // Graph all should work in the same way as spread graph all, as close as possible.
            var isGraphAll = GetIsGraphAllMode();
            var actvTkr = PrimaryActiveIdentifier;

            _yieldCurveLabel.Value = isGraphAll 
                ? MultipleCurvesTitle 
                : _state.ServiceProvider
                        .GetService<TickerMetadataCache>()
                        .GetMetadata(actvTkr).CompanyName;
        }

        /// <summary>
        /// Returns a read-only snapshot holding only plot-enumerable series, and an empty one
        /// before the curves plot exists.
        /// </summary>
        public ReadOnlyCollection<ICS_Series> Curves
        {
            get
            {
                // We are checking for null inside since we are invoking this getter when we load the chart,
                // and at that point, the curve plot could still be null.
                if (CurvesPlot == null)
                {
                    return new List<ICS_Series>().AsReadOnly();
                }
                return CurvesPlot.Series.Where(s => s.IsPlotEnumerable).ToList().AsReadOnly();
            }
        }

        /// <summary>
        /// Marks the tooltips stale so the next UpdateFinished with valid data pushes a fresh
        /// crosshair tooltip.
        /// </summary>
        public void SpreadModeUpdated()
        {
            _tooltipsInvalid = true;
        }
    }
}
