/*
 * Computes high, low, average and percent-change figures for a chart's primary price series, its
 * comparison series and a relative benchmark over a date window, and sends them to the view as
 * processor events. View events reach HandleViewModelEvent through the plugin dispatcher. Enable
 * and disable events switch the processor on and off. Settings events rebuild the series list and
 * resolve the window, either from slider dates snapped to the available data or from the dates of
 * the primary's high and low. They then queue all fetches into one request group and raise points
 * before and after that group runs, followed by the benchmark's change values. The PrimarySeries
 * setter keeps a data-change subscription that lets HandleRealtimeUpdate replay the last window,
 * recorded in _lastUpdateData, with a newer end date, while NeedBenchmarkUpdate decides whether
 * benchmark data is fetched again or reused. Static helpers map dates to indices, clamp dates to
 * the data or zoom range and do the arithmetic.
 */
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.PcmHelpers;
using BelreVo.Platform.Application.ICS.Model.TopPanelPlugins;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using ValueType = BelreVo.Platform.Application.ICS.General.PcmPlugin.ValueType;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Acts both as a plugin-framework processor, which receives view-model events and raises
    /// processor events, and as a top-panel plugin whose RequestUpdate, ProcessUpdate and IsNeeded
    /// hooks take part in the chart's data update cycle.
    /// </summary>
    public class PcmPluginProcessor : ICS.General.IcsPluginFramework.Processor, ITopPanelPlugin
    {
        /// <summary>
        /// Sentinel index meaning no usable date was found; GetHiLowDates returns it in failing
        /// PcmDateInfo objects, and HandleViewModelEvent compares against it to abandon an update.
        /// </summary>
        private readonly int _invalidDateIndex = -1;
        /// <summary>
        /// Built once in the constructor from the same chart and state, then passed to each
        /// PcmSeriesData built for the primary and comparison series, so all of them draw on one
        /// factory.
        /// </summary>
        private readonly PcmDataFactory _pcmDataFactory;
        private ICS_PriceChart _priceChartInterface;
        private ICS_State _state;

        /// <summary>
        /// Rebuilt by UpdatePcmSeries as the primary's comps followed by the primary itself;
        /// HandleViewModelEvent later removes the primary from this same list, so after a settings
        /// event it holds only the comps until the next rebuild.
        /// </summary>
        private List<ICS_Series> _pcmSeries = new List<ICS_Series>();
        /// <summary>
        /// Created only when NeedBenchmarkUpdate is set, and kept across calls so that later
        /// settings events with the flag cleared build their benchmark figures from this earlier
        /// fetch.
        /// </summary>
        private ICS_Data _benchmarkData;
        /// <summary>
        /// Set in the constructor and by EnablePcmPlugin, cleared once the benchmark fetch in
        /// HandleViewModelEvent has run; while false, the benchmark and total-return data are not
        /// requested again.
        /// </summary>
        internal bool NeedBenchmarkUpdate { get; set; }

        private ICS_Series _primarySeries;
        /// <summary>
        /// The setter moves the DataPointsChanged subscription from the old primary series to the
        /// new one, so only the current primary's data changes trigger HandleRealtimeUpdate. The
        /// equality check stops a repeated assignment from subscribing the handler twice, and
        /// assigning null just drops the old subscription.
        /// </summary>
        private ICS_Series PrimarySeries
        {
            get => _primarySeries;
            set
            {
                if (value == _primarySeries)
                    return;
                if (_primarySeries != null)
                {
                    _primarySeries.DataPointsChanged -= HandleRealtimeUpdate;
                }
                _primarySeries = value;
                if (_primarySeries != null)
                {
                    _primarySeries.DataPointsChanged += HandleRealtimeUpdate;
                }
            }
        }

        /// <summary>
        /// Scaled points from the most recent benchmark and total-return fetches; the return vector
        /// is attached to the benchmark wrapper in HandleViewModelEvent so a total-return change
        /// can be computed for the benchmark.
        /// </summary>
        private IList<DataPoint> _benchmarkDataVector = new List<DataPoint>();
        private IList<DataPoint> _returnDataVector = new List<DataPoint>();
        /// <summary>
        /// Stays null until a settings event has resolved a valid window; HandleRealtimeUpdate does
        /// nothing while it is null.
        /// </summary>
        private PreviousUpdateData _lastUpdateData;
        /// <summary>
        /// Gates realtime updates, data-mode changes and the RequestUpdate and ProcessUpdate hooks;
        /// it starts false and only EnablePcmPlugin sets it true.
        /// </summary>
        private bool PcmEnabled { get; set; }
        /// <summary>
        /// Tickers this processor added as comparison benchmarks in relative mode, so that
        /// DisablePcmPlugin and RemoveAddedComps remove only those; the set ignores duplicate adds
        /// of the same ticker.
        /// </summary>
        private HashSet<string> _addedComparisonTickers = new HashSet<string>();
        /// <summary>
        /// The hi/low choice of the last settings event, replayed by HandleRealtimeUpdate so a
        /// realtime refresh uses the same kind of window.
        /// </summary>
        private bool _lastUseHiLowDates;
        private PluginDispatcher _pluginDispatcher;


        /// <summary>
        /// Starts disabled, with the benchmark marked as needing a fetch, and registers the three
        /// event types this processor handles before wiring the dispatcher in both directions.
        /// </summary>
        public PcmPluginProcessor(PluginDispatcher dispatcher, ICS_PriceChart priceChartInterface, ICS_State state)
        {
            PcmEnabled = false;
            _pcmDataFactory = new PcmDataFactory(priceChartInterface, state);
            _priceChartInterface = priceChartInterface;
            _state = state;
            _pluginDispatcher = dispatcher;
            NeedBenchmarkUpdate = true;
            HandledEventTypes.Add(typeof(EnablePcmEventArgs));
            HandledEventTypes.Add(typeof(DisablePcmEventArgs));
            HandledEventTypes.Add(typeof(PcmViewModelEventArgs));
            ConnectEvents();
        }
        /// <summary>
        /// Immutable snapshot of the last resolved window: its begin date, whether its end matched
        /// the latest valid date at that time, and the mode that was shown.
        /// </summary>
        private class PreviousUpdateData
        {
            public PcmMode Mode { get { return _mode; } }
            public DateTime BeginDate { get { return _beginDate; } }
            public bool WasLatestValue { get { return _wasLatestValue; } }

            private readonly DateTime _beginDate;
            private readonly bool _wasLatestValue;
            private readonly PcmMode _mode;

            public PreviousUpdateData(DateTime beginDate, bool wasLatestValue, PcmMode mode)
            {
                _beginDate = beginDate;
                _wasLatestValue = wasLatestValue;
                _mode = mode;
            }
        }

        /// <summary>
        /// Window dates plus their positions in a series' date vector. An index of -1 means the
        /// dates could not be placed in the data; the two-argument constructor produces exactly
        /// that state and is used for failures.
        /// </summary>
        public class PcmDateInfo
        {
            public DateTime beginDate;
            public DateTime endDate;
            public int beginDateIndex;
            public int endDateIndex;

            public PcmDateInfo(DateTime begin, DateTime end)
            {
                beginDate = begin;
                endDate = end;
                beginDateIndex = -1;
                endDateIndex = -1;
            }

            public PcmDateInfo(DateTime begin, DateTime end, int beginIndex, int endIndex)
            {
                beginDate = begin;
                endDate = end;
                beginDateIndex = beginIndex;
                endDateIndex = endIndex;
            }
        }

        /// <summary>
        /// Each call adds one more subscription in each direction, since C# events are multicast,
        /// so a call here is matched by a single DisconnectEvents call to undo it.
        /// </summary>
        public void ConnectEvents()
        {
            this.ProcessorEvent += _pluginDispatcher.HandleProcessorEvent;
            _pluginDispatcher.ViewModelEvent += HandleViewModelEvent;
        }

        public void DisconnectEvents()
        {
            this.ProcessorEvent -= _pluginDispatcher.HandleProcessorEvent;
            _pluginDispatcher.ViewModelEvent -= HandleViewModelEvent;
        }

        /// <summary>
        /// Returns without enabling when the chart cannot take identifiers or has no primary
        /// identifier. PcmEnabled is set before HandleDataModeChange because that method returns at
        /// once while the flag is false. The Average drawing tool is switched off and the benchmark
        /// is forced on and marked for refetch before the initial slider range is sent.
        /// </summary>
        public void EnablePcmPlugin()
        {
            if (!_priceChartInterface.CanAcceptIdentifiers
                || string.IsNullOrEmpty(_priceChartInterface.PrimaryActiveIdentifier))
                return;

            _priceChartInterface.GetDrawingToolsManager().DeactivateDrawingTool(DrawingTools.Average);
            PcmEnabled = true;
            _priceChartInterface.OverrideNeedsBenchmark = true;
            _priceChartInterface.NeedsBenchmark = true;
            NeedBenchmarkUpdate = true;
            HandleDataModeChange();
            SetInitialSliderPosition();
        }

        /// <summary>
        /// Clears the flag, returns the benchmark requirement to the chart's own rule and removes,
        /// as deleted tickers, every comparison this processor recorded in _addedComparisonTickers;
        /// the set itself keeps its entries.
        /// </summary>
        public void DisablePcmPlugin()
        {
            PcmEnabled = false;
            _priceChartInterface.OverrideNeedsBenchmark = false;
            _priceChartInterface.RefreshNeedsBenchmark();
            var comps = new List<BenchmarkIdentifierInfo>(_addedComparisonTickers.Count);
            foreach (var ticker in _addedComparisonTickers)
            {
                comps.Add(BenchmarkIdentifiersManager.CreateTickerBenchmark(ticker));
            }
            _priceChartInterface.IDManager.RemoveComparisonBenchmarks(comps, TickersChangedRemovalType.TickerDeletion);
        }

        /// <summary>
        /// Refreshes the series list and reads the x dates of the primary's default source. With
        /// fewer than 20 dates the slider spans all of them; otherwise nine dates are trimmed from
        /// each end. Example: 100 dates give begin index 9 and end index 90, leaving indices 0 to 8
        /// and 91 to 99 outside. It returns false with no primary, no dates or an NA endpoint, and
        /// true once the MoveSlider event is raised.
        /// </summary>
        public bool SetInitialSliderPosition()
        {
            UpdatePcmSeries();
            if (PrimarySeries == null)
                return false;
            var vDates = PrimarySeries.GetDefaultPrimaryDataSource()
                .GetXDataPointsNaConverted<DateTime>().ToList();
            if (vDates.Count == 0)
                return false;

            DateTime endDate;
            DateTime beginDate;
            try
            {
                if (vDates.Count < 20)
                {
                    beginDate = vDates[0];
                    endDate = vDates[vDates.Count - 1];
                }
                else
                {
                    beginDate = vDates[9];
                    endDate = vDates[vDates.Count - 10];
                }
            }
            catch (Exception)
            {
                return false;
            }
            // An NA endpoint would give the view an unusable range, so no slider event is raised
            // for it.
            if (beginDate == NA.Val || endDate == NA.Val)
                return false;
            var args = new MoveSliderEventArgs(beginDate, endDate);
            RaiseProcessorEvent(this, args);
            return true;
        }

        /// <summary>
        /// Raises a bare request for the view to recalculate its sliders; no dates travel with it.
        /// </summary>
        public void RecalculateSliders()
        {
            var eventArgs = new RecalculateSliderEventArgs();
            RaiseProcessorEvent(this, eventArgs);
        }

        /// <summary>
        /// Runs only when enabled, when a window has already been resolved, when the primary has
        /// dates and closes, and when that earlier window ended on the latest valid date. It then
        /// re-runs HandleViewModelEvent with the old begin date, mode and hi/low flag but the new
        /// last date, so a window that tracked the newest point keeps tracking it. A window that
        /// ended earlier is left where it was.
        /// </summary>
        public void HandleRealtimeUpdate(object sender, SeriesDataPointsChangedEventArgs args)
        {
            if (!PcmEnabled)
                return;
            var pcmSeriesData = new PcmSeriesData(PrimarySeries, _priceChartInterface, _state, _pcmDataFactory);
            if (_lastUpdateData == null || pcmSeriesData.DateDataVector.Count == 0 || pcmSeriesData.CloseDataVector.Count == 0)
                return;
            if (!_lastUpdateData.WasLatestValue)
                return;

            var vmArgs = new PcmViewModelEventArgs();
            vmArgs.PcmMode = _lastUpdateData.Mode;
            vmArgs.UseHiLowDates = _lastUseHiLowDates;
            var endDate = GetLastDate(pcmSeriesData, _state.GetIcsChart());
            var startEndDates = new ChartDatePair(_lastUpdateData.BeginDate, endDate);
            vmArgs.StartEndDates = startEndDates;
            HandleViewModelEvent(null, vmArgs);
        }

        #region Setup

        /// <summary>
        /// Returns "--" for a null series. When the series fetches in the local-currency marker,
        /// the actual ISO code is looked up in the ticker metadata cache before the code is turned
        /// into a display name.
        /// </summary>
        private string GetResolvedCurrencyName(ICS_Series series)
        {
            if (series == null)
                return "--";

            string currencyCode = series.CurrencyResolver.FetchCurrency;
            if (currencyCode == CurrencyTools.CurrNameLocal)
            {
                var tickerMetadataCache = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
                var tickerMetadata = tickerMetadataCache.GetMetadata(series.GetTicker());
                currencyCode = tickerMetadata.CurrencyISO;
            }

            return CurrencyTools.GetNameFromCode(currencyCode);
        }
        #endregion

        #region MessageHandlers
        /// <summary>
        /// Enable and disable events are checked first; since "is" is false for null, the null
        /// check after them still catches a missing event. Any other non-null event must be a
        /// PcmViewModelEventArgs, because the code below casts to that type and the cast throws
        /// otherwise.
        /// </summary>
        public override void HandleViewModelEvent(object source, ViewModelEventArgs e)
        {
            if (e is EnablePcmEventArgs)
            {
                EnablePcmPlugin();
                return;
            }
            if (e is DisablePcmEventArgs)
            {
                DisablePcmPlugin();
                return;
            }
            if (e == null)
                return;

            // Rebuilds the series list and the primary subscription; when no primary series
            // resolves the list stays empty and nothing is sent to the view.
            UpdatePcmSeries();
            if (_pcmSeries.Count == 0)
            {
                return;
            }

            var pcmMode = ((PcmViewModelEventArgs)e).PcmMode;
            var dataMode = _priceChartInterface.DataMode;
            var useHiLowDates = ((PcmViewModelEventArgs)e).UseHiLowDates;
            var startEndDates = ((PcmViewModelEventArgs)e).StartEndDates;

            // The cache is served through the service provider, which throws if no
            // TickerMetadataCache is registered.
            var primaryTickerMetadata = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(PrimarySeries.GetTicker());

            var setupArgs = new SetupPcmViewEventArgs();
            string benchmarkTicker = null;
            if (_priceChartInterface.PcmPlot != null)
            {
                benchmarkTicker = _priceChartInterface.PcmPlot.RelativeBenchmark;
            }
            // The benchmark row is shown only in relative mode, and only when the plot names a
            // benchmark that is also present among the chart's comparison benchmarks.
            setupArgs.IsBenchmarkSeriesVisible = dataMode == DataMode.REL_MODE
                && benchmarkTicker != null && _priceChartInterface.IDManager.DoesComparisonBenchmarkExist(benchmarkTicker);
            setupArgs.PcmMode = pcmMode;
            setupArgs.Primary = new SetupPcmViewEventArgs.PcmPrimarySeriesData(
                primaryTickerMetadata.Ticker, primaryTickerMetadata.CompanyName, GetResolvedCurrencyName(PrimarySeries));
            var queueObject = new DataRequestGroup();
            var tickerMetadataCache = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
            var compsSetup = new List<SetupPcmViewEventArgs.PcmSeriesData>();
            // Comparison rows skip null entries, the primary and the first plot's relative
            // benchmark, so the benchmark appears only in its own row set just below.
            foreach (var series in _pcmSeries)
            {
                if (series == null || series.GetTicker() == PrimarySeries.GetTicker()
                    || series.GetTicker() == _priceChartInterface.Plots.First().RelativeBenchmark)
                    continue;
                var metadata = tickerMetadataCache.GetMetadata(series.GetTicker());
                compsSetup.Add(new SetupPcmViewEventArgs.PcmSeriesData(metadata.Ticker, metadata.CompanyName));
            }
            setupArgs.Comps = compsSetup;
            var benchmarkTickerControl = _priceChartInterface.Plots.First().RelativeBenchmark;
            setupArgs.Benchmark = new SetupPcmViewEventArgs.PcmSeriesData(
                benchmarkTickerControl, tickerMetadataCache.GetMetadata(benchmarkTickerControl).CompanyName);
            // The setup event goes out before any data is fetched, so the view has its rows and
            // labels before point values arrive.
            RaiseProcessorEvent(this, setupArgs);

            //We need to do this twice because we need need the values of the primary
            //series in order to determine the high & low dates.
            var seriesDataByMode = new List<PcmSeriesData>();
            #region Get All Data
            // The primary's data object is queued first and its resolved frequency is copied to
            // each comparison, so every series is fetched at the primary's frequency. Comparisons
            // are inserted at the front, leaving the primary last. Example: comps A and B give the
            // order B, A, primary.
            var seriesDataForNormalization = new PcmSeriesData(PrimarySeries, _priceChartInterface, _state, _pcmDataFactory);
            FrequencySetting resolvedFrequency = FrequencySetting.Blank;
            {
                if (seriesDataForNormalization != null)
                {
                    seriesDataForNormalization.QueueDataFetch(queueObject);
                    resolvedFrequency = seriesDataForNormalization.ResolvedFrequency;
                    seriesDataByMode.Add(seriesDataForNormalization);
                }
                // This is the same list object as _pcmSeries, so removing the primary here also
                // removes it from the field.
                var series = _pcmSeries;
                series.Remove(PrimarySeries);
                foreach (var s in series)
                {
                    if (s != null)
                    {
                        var data = new PcmSeriesData(s, _priceChartInterface, _state, _pcmDataFactory);
                        if (data != null)
                        {
                            data.ResolvedFrequency = resolvedFrequency;
                            data.QueueDataFetch(queueObject);
                            seriesDataByMode.Insert(0, data);
                        }
                    }
                }
            }
            #endregion
            PcmDateInfo hiLowDates = null;
            PcmDateInfo sliderDates = null;
            // In hi/low mode the window spans the primary's highest and lowest values, and an
            // unresolved extreme stops the update with a logged error.
            if (useHiLowDates)
            {
                if (seriesDataForNormalization == null)
                {
                    AtlasLogger.Error("no primary series data");
                    return;
                }
                hiLowDates = GetHiLowDates(seriesDataForNormalization);
                if (hiLowDates == null || hiLowDates.beginDateIndex == _invalidDateIndex || hiLowDates.endDateIndex == _invalidDateIndex)
                {
                    AtlasLogger.Error("invalid primary hi/low dates");
                    return;
                }
            }
            else
            {
                if (seriesDataForNormalization == null)
                {
                    AtlasLogger.Error("no primary series data");
                    return;
                }
                bool datesChanged;
                // Otherwise the caller's slider dates are clamped and snapped to real data dates.
                // Unplaceable dates end the update quietly, and snapped dates that differ from the
                // request move the view's sliders to match.
                sliderDates = NormalizeDates(startEndDates, _state.GetIcsChart(), seriesDataForNormalization, out datesChanged);
                if (sliderDates.beginDateIndex == _invalidDateIndex || sliderDates.endDateIndex == _invalidDateIndex)
                {
                    return;
                }
                if (datesChanged)
                {
                    var moveSliderEventArgs = new MoveSliderEventArgs(sliderDates.beginDate, sliderDates.endDate);
                    RaiseProcessorEvent(this, moveSliderEventArgs);
                }
            }
            // WasLatestValue is true when the window ends on the primary's last valid date, which
            // is what lets HandleRealtimeUpdate extend the window as new points arrive.
            _lastUseHiLowDates = useHiLowDates;
            var datesToUsePriorToBenchmarkUpdate = useHiLowDates ? hiLowDates : sliderDates;
            var lastDate = GetLastDate(seriesDataForNormalization, _state.GetIcsChart());
            _lastUpdateData = new PreviousUpdateData(datesToUsePriorToBenchmarkUpdate.beginDate, lastDate == datesToUsePriorToBenchmarkUpdate.endDate, pcmMode);

            var preliminaryPointsEventArgs = new PcmProcessorEventArgs();
            preliminaryPointsEventArgs.PcmMode = pcmMode;
            preliminaryPointsEventArgs.Points = new List<PcmPoint>();
            // In ABS_MUTLI mode with hi/low dates each series gets its own high-to-low window; in
            // every other case all series share the primary's window, and its indices are applied
            // to each series' own vectors.
            foreach (var seriesData in seriesDataByMode)
            {
                if (seriesData != null)
                {
                    var dates = sliderDates;
                    if (pcmMode == PcmMode.ABS_MUTLI)
                    {
                        if (useHiLowDates)
                        {
                            dates = GetHiLowDates(seriesData);
                        }
                    }
                    else
                    {
                        if (useHiLowDates)
                        {
                            dates = hiLowDates;
                        }
                    }

                    preliminaryPointsEventArgs.Points.AddRange(GetSeriesPoints(seriesData, dates, pcmMode));
                }
            }

            RaiseProcessorEvent(this, preliminaryPointsEventArgs);
            ICS_Data returnData = null;
            // Two separate data objects, built from the definitions of the chart's price series
            // and total-return series, fetch close prices and total returns for the first plot's
            // relative benchmark at the primary's resolved frequency, in the same request group as
            // the series data.
            if (NeedBenchmarkUpdate)
            {
                string primaryComp = _priceChartInterface.Plots.First().RelativeBenchmark;

                var dataSourceDescriptor = new DataSourceDescriptor(_state.GetSeriesCollection().getPriceSeries().Behavior.PrimaryDataSourceReference.DataSource.Definition, FdsChartInfo.Empty);
                _benchmarkData = ICS_Factories.CreateDataObject(_state, dataSourceDescriptor, "PCM DATA, NOT A TARGET FDSCHART DATA", NoopAxis.Instance, isTransformable: true);
                _benchmarkData.SetTicker(primaryComp);
                _benchmarkData.UpdateIndividualFrequency(resolvedFrequency);
                _benchmarkData.RequestUpdate(false, queueObject);

                var returnDataSourceDescriptor = new DataSourceDescriptor(_state.GetSeriesCollection().getTotalReturnSeries().Behavior.PrimaryDataSourceReference.DataSource.Definition, FdsChartInfo.Empty);
                returnData = ICS_Factories.CreateDataObject(_state, returnDataSourceDescriptor, "PCM DATA, NOT A TARGET FDSCHART DATA", NoopAxis.Instance, isTransformable: true);
                returnData.SetTicker(primaryComp);
                returnData.UpdateIndividualFrequency(resolvedFrequency);
                returnData.RequestUpdate(false, queueObject);
            }

            // A single Execute runs every request queued above, so series and benchmark data
            // arrive together before they are read back below.
            _state.DataFetcher.Execute(queueObject);
            if (NeedBenchmarkUpdate)
            {
                // We need to determine for whether we need to update the benchmarkdata yet again.
                // For instance if we start with primary PG vs SPX, but then the user adds in AAPL to the plot.
                // Then when we get new primary data for PG we need to recompute the vs AAPL value.
                if (_benchmarkData != null)
                {
                    // The standalone update turns the fetched results into scaled points, which
                    // are copied into lists for later index lookups.
                    _benchmarkData.RunStandaloneUpdate(queueObject);
                    _benchmarkDataVector = _benchmarkData.GetScaledDataPoints().ToList();
                }
                if (returnData != null)
                {
                    returnData.RunStandaloneUpdate(queueObject);
                    _returnDataVector = returnData.GetScaledDataPoints().ToList();
                }
                // Cleared here so later settings events reuse _benchmarkData until something sets
                // the flag again.
                NeedBenchmarkUpdate = false;
            }

            // Each series reads its own results from the executed group before the second round of
            // points is computed.
            foreach (var seriesData in seriesDataByMode)
            {
                if (seriesData != null)
                {
                    seriesData.UpdateData(queueObject);
                }
            }

            // Second round of points, computed with the freshly fetched data and the same choice
            // of window per series as the first round.
            preliminaryPointsEventArgs = new PcmProcessorEventArgs();
            preliminaryPointsEventArgs.PcmMode = pcmMode;
            preliminaryPointsEventArgs.Points = new List<PcmPoint>();
            foreach (var seriesData in seriesDataByMode)
            {
                if (seriesData != null)
                {
                    var dates = sliderDates;
                    if (pcmMode == PcmMode.ABS_MUTLI)
                    {
                        if (useHiLowDates)
                        {
                            dates = GetHiLowDates(seriesData);
                        }
                    }
                    else
                    {
                        if (useHiLowDates)
                        {
                            dates = hiLowDates;
                        }
                    }

                    preliminaryPointsEventArgs.Points.AddRange(GetSeriesPoints(seriesData, dates, pcmMode));
                }
            }

            RaiseProcessorEvent(this, preliminaryPointsEventArgs);
            // This is the same window that was recorded in _lastUpdateData above.
            PcmDateInfo dates2 = ((PcmViewModelEventArgs)e).UseHiLowDates ? hiLowDates : sliderDates;
            // Wraps the benchmark ticker and its close data as a series so the shared change
            // helpers work on it; when no refetch happened in this call, the return vector is the
            // one kept from the previous fetch.
            var fakeData = new PcmSeriesData(_priceChartInterface.Plots.First().RelativeBenchmark, _benchmarkData, _priceChartInterface, _state);
            fakeData.ReturnDataVector = _returnDataVector;

            // Benchmark changes are computed at the primary's window indices, so they line up only
            // when the benchmark's vectors share the primary's date positions.
            var priceChangeBenchmark = GetChangeValue(fakeData, dates2, SeriesDataType.CLOSE_PRICE);
            var totalReturnChangeBenchmark = GetChangeValue(fakeData, dates2, SeriesDataType.TOTAL_RETURN);
            PointPair<double> compValue = null;
            // A begin/end close pair for the benchmark is added only in absolute mode, only when
            // comparison identifiers exist, and only when benchmark data has been created.
            if (dataMode == DataMode.ABS_MODE && HasComparisonIDs() && _benchmarkData != null)
            {
                compValue = GetPointPair<double>(fakeData, dates2, SeriesDataType.CLOSE_PRICE);
            }

            preliminaryPointsEventArgs = new PcmProcessorEventArgs();
            preliminaryPointsEventArgs.PcmMode = pcmMode;

            preliminaryPointsEventArgs.Points = new List<PcmPoint>();

            preliminaryPointsEventArgs.Points.Add(priceChangeBenchmark);
            preliminaryPointsEventArgs.Points.Add(totalReturnChangeBenchmark);
            if (compValue != null)
            {
                preliminaryPointsEventArgs.Points.Add(compValue);
            }
            RaiseProcessorEvent(this, preliminaryPointsEventArgs);
            // In hi/low mode the sliders are moved last, to the high/low window that produced the
            // figures.
            if (((PcmViewModelEventArgs)e).UseHiLowDates)
            {
                var moveSliderEventArgs = new MoveSliderEventArgs(dates2.beginDate, dates2.endDate);
                RaiseProcessorEvent(this, moveSliderEventArgs);
            }
        }

        /// <summary>
        /// A missing start becomes DateTime.MinValue and a missing end DateTime.MaxValue, and
        /// BindDate then clamps both into the valid data range or the zoom range. Both dates are
        /// mapped to the nearest available indices, and equal indices are spread apart.
        /// outDatesChanged reports whether clamping or snapping moved either date, so the caller
        /// knows to update the sliders.
        /// </summary>
        internal static PcmDateInfo NormalizeDates(ChartDatePair chartDates, ICS_Chart chart,
            IPcmSeriesData data, out bool outDatesChanged)
        {
            bool datesChanged = false;
            DateTime startDate = chartDates.StartDate.GetValueOrDefault(DateTime.MinValue);
            DateTime endDate = chartDates.EndDate.GetValueOrDefault(DateTime.MaxValue);
            datesChanged |= BindDate(ref startDate, chart, data);
            datesChanged |= BindDate(ref endDate, chart, data);
            var availableDates = data.DateDataVector.Select<DataPoint, DateTime>(x => x.Y.ValueAs<DateTime>()).ToList();
            int beginDateIndex = GetClosestDateIndex(startDate, availableDates);
            int endDateIndex = GetClosestDateIndex(endDate, availableDates);
            // If either lookup fails this returns here. It keeps the caller's dates and
            // sets indices of -1.
            if (beginDateIndex < 0 || endDateIndex < 0)
            {
                outDatesChanged = false;
                return new PcmDateInfo(chartDates.StartDate.GetValueOrDefault(DateTime.MinValue), chartDates.EndDate.GetValueOrDefault(DateTime.MaxValue), -1, -1);
            }
            // A zero-length window would give equal begin and end values, so the indices are
            // separated first.
            if (beginDateIndex == endDateIndex)
            {
                FixIdenticalDateIndicies(ref beginDateIndex, ref endDateIndex, availableDates.Count);
            }
            // The returned dates are taken from the data vector, so they always match real points
            // when both indices resolved.
            datesChanged |= startDate != availableDates[beginDateIndex];
            datesChanged |= endDate != availableDates[endDateIndex];
            startDate = availableDates[beginDateIndex];
            endDate = availableDates[endDateIndex];
            outDatesChanged = datesChanged;
            return new PcmDateInfo(startDate, endDate, beginDateIndex, endDateIndex);
        }

        /// <summary>
        /// When both indices sit on the first or last date, the window is reset to run from 10% of
        /// the count to 90% of it, capped at the last index. Example: 5 dates give start 0 and end
        /// 4; 50 dates give start 5 and end 45. With a single date both stay at 0. Inside the
        /// range, the start simply steps back one place.
        /// </summary>
        private static void FixIdenticalDateIndicies(ref int startDateIndex, ref int endDateIndex, int datesCount)
        {
            if (startDateIndex == 0 || datesCount - 1 == startDateIndex)
            {
                startDateIndex = (int)(datesCount * .1f);
                endDateIndex = Math.Min(datesCount - (int)(datesCount * .1f), datesCount - 1);
                return;
            }

            if (startDateIndex > 0)
            {
                startDateIndex--;
            }
            else if (endDateIndex < datesCount - 1)
            {
                endDateIndex++;
            }
        }

        /// <summary>
        /// Clamps the date into the series' range and returns whether it moved. The upper bound is
        /// checked first, so a date can be moved by only one of the two checks per call.
        /// </summary>
        private static bool BindDate(ref DateTime date, ICS_Chart chart, IPcmSeriesData data)
        {
            DateTime lastDate = GetLastDate(data, chart);
            if (DateTime.Compare(date, lastDate) > 0)
            {
                date = lastDate;
                return true;
            }

            DateTime firstDate = GetFirstDate(data, chart);
            if (DateTime.Compare(date, firstDate) < 0)
            {
                date = firstDate;
                return true;
            }
            return false;
        }

        /// <summary>
        /// True when the chart has at least one comparison identifier.
        /// </summary>
        private bool HasComparisonIDs()
        {
            return _priceChartInterface.ComparisonIdentifiersState.Identifiers.Any();
        }

        /// <summary>
        /// ABS_MUTLI mode yields range statistics: the high of the highs, the low of the lows, the
        /// average close, the close change, the volume high, low and average as floats, and the
        /// total-return change. Other modes yield begin/end value pairs plus the same change
        /// values. A vector that is null contributes nothing, and a null series or window yields an
        /// empty list.
        /// </summary>
        private static IEnumerable<PcmPoint> GetSeriesPoints(PcmSeriesData seriesData, PcmDateInfo dates, PcmMode pcmMode)
        {
            if (seriesData == null || dates == null)
                return new List<PcmPoint>();
            var returnVal = new List<PcmPoint>();
            if (pcmMode == PcmMode.ABS_MUTLI)
            {
                if (seriesData.HighDataVector != null)
                {
                    returnVal.Add(GetPointInRange<double>(seriesData, dates, ValueType.HIGH, SeriesDataType.HIGH_PRICE));
                }

                if (seriesData.LowDataVector != null)
                {
                    returnVal.Add(GetPointInRange<double>(seriesData, dates, ValueType.LOW, SeriesDataType.LOW_PRICE));
                }

                if (seriesData.CloseDataVector != null)
                {
                    returnVal.Add(GetPointInRange<double>(seriesData, dates, ValueType.AVERAGE, SeriesDataType.CLOSE_PRICE));
                    returnVal.Add(GetChangeValue(seriesData, dates, SeriesDataType.CLOSE_PRICE));
                }

                if (seriesData.VolumeDataVector != null)
                {
                    returnVal.Add(GetPointInRange<float>(seriesData, dates, ValueType.HIGH, SeriesDataType.VOLUME));
                    returnVal.Add(GetPointInRange<float>(seriesData, dates, ValueType.LOW, SeriesDataType.VOLUME));
                    returnVal.Add(GetPointInRange<float>(seriesData, dates, ValueType.AVERAGE, SeriesDataType.VOLUME));
                }

                if (seriesData.ReturnDataVector != null)
                {
                    returnVal.Add(GetChangeValue(seriesData, dates, SeriesDataType.TOTAL_RETURN));
                }
            }
            else
            {
                if (seriesData.HighDataVector != null)
                {
                    returnVal.Add(GetPointPair<double>(seriesData, dates, SeriesDataType.HIGH_PRICE));
                }

                if (seriesData.LowDataVector != null)
                {
                    returnVal.Add(GetPointPair<double>(seriesData, dates, SeriesDataType.LOW_PRICE));
                }

                if (seriesData.CloseDataVector != null)
                {
                    returnVal.Add(GetPointPair<double>(seriesData, dates, SeriesDataType.CLOSE_PRICE));
                    returnVal.Add(GetChangeValue(seriesData, dates, SeriesDataType.CLOSE_PRICE));
                }

                if (seriesData.VolumeDataVector != null)
                {
                    returnVal.Add(GetPointPair<double>(seriesData, dates, SeriesDataType.VOLUME));
                }

                if (seriesData.ReturnDataVector != null)
                {
                    returnVal.Add(GetChangeValue(seriesData, dates, SeriesDataType.TOTAL_RETURN));
                }
            }
            return returnVal;
        }

        /// <summary>
        /// Returns an empty pair when the window is unresolved or the type is not high, low, close
        /// or volume. A begin or end value that cannot be read leaves that side at its default
        /// value while its date is still set.
        /// </summary>
        private static PointPair<T> GetPointPair<T>(PcmSeriesData seriesData, PcmDateInfo dates, SeriesDataType seriesDataType)
        {
            if (seriesData == null || dates == null)
            {
                return new PointPair<T>();
            }
            if (dates.beginDateIndex == -1 || dates.endDateIndex == -1)
            {
                return new PointPair<T>();
            }

            var returnVal = new PointPair<T>();
            returnVal.Ticker = seriesData.Ticker;
            returnVal.IdName = seriesData.IdName;
            returnVal.DataType = seriesDataType;
            returnVal.BeginPoint.ValueDate = dates.beginDate;
            returnVal.EndPoint.ValueDate = dates.endDate;
            IList<DataPoint> dataVector;
            if (seriesDataType == SeriesDataType.HIGH_PRICE)
            {
                dataVector = seriesData.HighDataVector;
            }
            else if (seriesDataType == SeriesDataType.LOW_PRICE)
            {
                dataVector = seriesData.LowDataVector;
            }
            else if (seriesDataType == SeriesDataType.CLOSE_PRICE)
            {
                dataVector = seriesData.CloseDataVector;
            }
            else if (seriesDataType == SeriesDataType.VOLUME)
            {
                dataVector = seriesData.VolumeDataVector;
            }
            else
            {
                return new PointPair<T>();
            }

            DataPoint dataPoint;
            if (DataVectorHelper.TryGetValue(dataVector, dates.beginDateIndex, out dataPoint))
            {
                returnVal.BeginPoint.Value = dataPoint.Y.ValueAs<T>();
            }

            if (DataVectorHelper.TryGetValue(dataVector, dates.endDateIndex, out dataPoint))
            {
                returnVal.EndPoint.Value = dataPoint.Y.ValueAs<T>();
            }

            return returnVal;
        }

        /// <summary>
        /// The point starts as NA in both value and date, so each early return hands back an NA
        /// result carrying the ticker, type and window.
        /// </summary>
        private static PointInRange<T> GetPointInRange<T>(PcmSeriesData seriesData, PcmDateInfo dates, ValueType valueType, SeriesDataType seriesDataType)
        {
            if (seriesData == null || dates == null)
            {
                return new PointInRange<T>();
            }

            if (dates.beginDateIndex == -1 || dates.endDateIndex == -1)
            {
                return new PointInRange<T>();
            }

            PointInRange<T> returnVal = new PointInRange<T>();
            returnVal.Ticker = seriesData.Ticker;
            returnVal.IdName = seriesData.IdName;
            returnVal.DataType = seriesDataType;
            returnVal.ValueType = valueType;
            returnVal.StartDate = dates.beginDate;
            returnVal.EndDate = dates.endDate;
            returnVal.Point.Value = NaConvert.Convert<T>(NA.Val);
            returnVal.Point.ValueDate = (DateTime)NA.Val;
            IList<DataPoint> dateDataVector = seriesData.DateDataVector;
            if (dateDataVector == null)
            {
                return returnVal;
            }

            // High and low fall back to the close vector when their own vector is empty or holds
            // only NA values.
            IList<DataPoint> dataVector = seriesData.CloseDataVector;
            if (seriesDataType == SeriesDataType.HIGH_PRICE)
            {
                if (seriesData.HighDataVector.Count > 0 && !seriesData.HighDataVector.IsNaList())
                {
                    dataVector = seriesData.HighDataVector;
                }
            }
            else if (seriesDataType == SeriesDataType.LOW_PRICE)
            {
                if (seriesData.LowDataVector.Count > 0 && !seriesData.LowDataVector.IsNaList())
                {
                    dataVector = seriesData.LowDataVector;
                }
            }
            else if (seriesDataType == SeriesDataType.CLOSE_PRICE)
            {
                dataVector = seriesData.CloseDataVector;
            }
            else if (seriesDataType == SeriesDataType.VOLUME)
            {
                dataVector = seriesData.VolumeDataVector;
            }
            else
            {
                return returnVal;
            }

            if (dataVector == null)
            {
                return returnVal;
            }

            // Guards the GetRange call below, which would throw if the window ran past the vector.
            if (dates.beginDateIndex >= dataVector.Count || dates.endDateIndex >= dataVector.Count)
            {
                return returnVal;
            }

            // GetRange includes beginDateIndex and endDateIndex, with a count of end
            // minus begin plus one. Example: begin 2 and end 6 take items 2 to 6.
            var range = dataVector.ToList().GetRange(dates.beginDateIndex, dates.endDateIndex - dates.beginDateIndex + 1);
            List<T> valuesInRange = null;
            // The values are converted to the requested element type, and a failed conversion
            // leaves the NA result. An unsupported T returns the same result.
            if (typeof(T) == typeof(double))
            {
                IList<double> convertedVector;
                if (!DataVectorHelper.ConvertToDoubleVector(range.Select(x => x.Y.Value).ToList(), out convertedVector))
                {
                    return returnVal;
                }
                valuesInRange = (List<T>)(object)convertedVector;
            }
            else if (typeof(T) == typeof(float))
            {
                IList<float> convertedVector;
                if (!DataVectorHelper.ConvertToFloatVector(range.Select(x => x.Y.Value).ToList(), out convertedVector))
                {
                    return returnVal;
                }
                valuesInRange = (List<T>)(object)convertedVector;
            }
            else if (typeof(T) == typeof(int))
            {
                IList<int> convertedVector;
                if (!DataVectorHelper.ConvertToIntVector(range.Select(x => x.Y.Value).ToList(), out convertedVector))
                {
                    return returnVal;
                }
                valuesInRange = (List<T>)(object)convertedVector;
            }
            else if (typeof(T) == typeof(string))
            {
                IList<string> convertedVector;
                if (!DataVectorHelper.ConvertToStringVector(range.Select(x => x.Y.Value).ToList(), out convertedVector))
                {
                    return returnVal;
                }
                valuesInRange = (List<T>)(object)convertedVector;
            }
            else
            {
                return returnVal;
            }

            // For HIGH and LOW, endIndex is the first position of the extreme within the range,
            // and the date is read at the window's begin index plus that offset. Example: begin 10
            // with the maximum at offset 3 dates the point at index 13. For AVERAGE the offset
            // stays 0, so the point carries the begin date.
            int endIndex = 0;
            T neededVal = default(T);
            if (valueType == ValueType.HIGH)
            {
                neededVal = valuesInRange.Max();
                endIndex = valuesInRange.IndexOf(neededVal);
            }
            else if (valueType == ValueType.LOW)
            {
                neededVal = valuesInRange.Min();
                endIndex = valuesInRange.IndexOf(neededVal);
            }
            else if (valueType == ValueType.AVERAGE)
            {
                // The divisor equals the range length taken above, so this is a plain mean of
                // those items. Example: four closes of 10, 12, 14 and 16 average to 13. When the
                // indices are equal, the single value is its own average.
                int numInRange = dates.endDateIndex - dates.beginDateIndex + 1;
                if (numInRange != 0)
                {
                    if (typeof(T) == typeof(double))
                    {
                        neededVal = (T)(object)(valuesInRange.Cast<double>().Sum() / numInRange);
                    }
                    else if (typeof(T) == typeof(float))
                    {
                        neededVal = (T)(object)(valuesInRange.Cast<float>().Sum() / numInRange);
                    }
                    else
                    {
                        // Only double and float averages are computed; int and string averages
                        // return the NA result.
                        return returnVal;
                    }
                }
            }
            else
            {
                return returnVal;
            }

            DataPoint point;
            if (DataVectorHelper.TryGetValue(dateDataVector, dates.beginDateIndex + endIndex, out point))
            {
                returnVal.Point.ValueDate = point.Y.ValueAs<DateTime>();
            }
            returnVal.Point.Value = neededVal;
            return returnVal;
        }

        /// <summary>
        /// Removes every recorded comparison, as a removal in relative mode and as a deletion
        /// otherwise; the recorded set is left unchanged.
        /// </summary>
        public void RemoveAddedComps()
        {
            var comps = new List<BenchmarkIdentifierInfo>(_addedComparisonTickers.Count);
            foreach (var ticker in _addedComparisonTickers)
            {
                comps.Add(BenchmarkIdentifiersManager.CreateTickerBenchmark(ticker));
            }
            TickersChangedRemovalType removalType;
            removalType = TickersChangedRemovalType.None;
            if (_priceChartInterface.PcmPlot.EffectiveDataModeInfo.DataModeSelection
                == PlotDataModeOptions.Relative)
            {
                removalType = TickersChangedRemovalType.TickerRemoval;
            }
            else
            {
                removalType = TickersChangedRemovalType.TickerDeletion;
            }
            _priceChartInterface.IDManager.RemoveComparisonBenchmarks(comps, removalType);
        }

        /// <summary>
        /// Percent change between the begin and end indices of the close or total-return vector,
        /// passing the series' IndexValue so indexed data is handled. An unresolved window or any
        /// other data type returns an empty ChangeValue.
        /// </summary>
        private static ChangeValue GetChangeValue(PcmSeriesData seriesData, PcmDateInfo dates, SeriesDataType seriesDataType)
        {
            if (seriesData == null || dates == null)
            {
                return new ChangeValue();
            }

            if (dates.beginDateIndex == -1 || dates.endDateIndex == -1)
            {
                return new ChangeValue();
            }

            ChangeValue returnVal = new ChangeValue();
            returnVal.Ticker = seriesData.Ticker;
            returnVal.IdName = seriesData.IdName;
            returnVal.DataType = seriesDataType;
            double value;
            if (seriesDataType == SeriesDataType.CLOSE_PRICE)
            {
                value = GetPercentChange(seriesData.CloseDataVector, dates.beginDateIndex, dates.endDateIndex, seriesData.IndexValue);
            }
            else if (seriesDataType == SeriesDataType.TOTAL_RETURN)
            {
                value = GetPercentChange(seriesData.ReturnDataVector, dates.beginDateIndex, dates.endDateIndex, seriesData.IndexValue);
            }
            else
            {
                return new ChangeValue();
            }

            returnVal.Value = value;
            returnVal.StartDate = dates.beginDate;
            returnVal.EndDate = dates.endDate;
            return returnVal;
        }

        /// <summary>
        /// Does nothing while disabled. In relative mode the plot's benchmark is added as a
        /// comparison, recorded, and the separate benchmark requirement is dropped. In other modes
        /// the benchmark comparison is forgotten and removed, and the benchmark is required again.
        /// Without a PCM plot the ticker stays empty and only the requirement changes.
        /// </summary>
        internal void HandleDataModeChange()
        {
            if (!PcmEnabled)
                return;
            var ticker = string.Empty;
            if (_priceChartInterface.PcmPlot != null)
            {
                ticker = _priceChartInterface.PcmPlot.RelativeBenchmark;
            }

            if (_priceChartInterface.DataMode == DataMode.REL_MODE)
            {
                if (!string.IsNullOrEmpty(ticker))
                {
                    _priceChartInterface.IDManager.AddComparisonBenchmarks(new List<BenchmarkIdentifierInfo>() { BenchmarkIdentifiersManager.CreateTickerBenchmark(ticker) }, TickersChangedRemovalType.TickerRemoval);
                    _addedComparisonTickers.Add(ticker);
                }
                _priceChartInterface.NeedsBenchmark = false;
            }
            else
            {
                if (!string.IsNullOrEmpty(ticker))
                {
                    _addedComparisonTickers.Remove(ticker);
                    _priceChartInterface.IDManager.RemoveComparisonBenchmarks(new List<BenchmarkIdentifierInfo>() { BenchmarkIdentifiersManager.CreateTickerBenchmark(ticker) }, TickersChangedRemovalType.TickerDeletion);
                }
                _priceChartInterface.NeedsBenchmark = true;
            }
        }


        /// <summary>
        /// The primary is assigned through the property so the realtime subscription follows it.
        /// The list gets the comps first and the primary last, and a metadata fetch job is queued
        /// for each ticker.
        /// </summary>
        private void UpdatePcmSeries()
        {
            _pcmSeries.Clear();
            PrimarySeries = _state.GetIcsChart().GetSeries(_priceChartInterface.GetPrimarySeries());
            if (PrimarySeries != null)
            {
                _pcmSeries.AddRange(PrimarySeries.GetComps());
                _pcmSeries.Add(PrimarySeries);
                foreach (var s in _pcmSeries)
                {
                    var tickerMetadataCache = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
                    tickerMetadataCache.QueueTickerMetadataFetchJob(s.GetTicker());
                }
            }
        }

        
        /// <summary>
        /// Finds the indices of the highest and lowest values and returns them in date order as a
        /// window. High and low vectors are used when both exist, and the closes stand in for both
        /// when either is missing or the series draws as a line. Any failed conversion or missing
        /// extreme returns NA dates with -1 indices.
        /// </summary>
        private PcmDateInfo GetHiLowDates(PcmSeriesData seriesData)
        {
            if (seriesData == null)
            {
                return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
            }

            IList<double> closeData = null;
            if (!DataVectorHelper.ConvertToDoubleVector(seriesData.CloseDataVector.Select(x => x.Y.Value).ToList(), out closeData)
                || closeData == null)
            {
                return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
            }

            bool construct = false;
            ICS_PriceSeries series = seriesData.Series as ICS_PriceSeries;
            if (series != null && series.ActiveDrawStyle.FdsChartDrawStyle == DrawStyle.FC_DRAW_LINE)
            {
                construct = true; //LineGraph
            }
            IList<double> highData = null;
            if (seriesData.HighDataVector != null && seriesData.HighDataVector.Any())
            {
                if (!DataVectorHelper.ConvertToDoubleVector(seriesData.HighDataVector.Select(x => x.Y.Value).ToList(), out highData))
                {
                    return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
                }
            }
            IList<double> lowData = null;
            if (seriesData.LowDataVector != null && seriesData.LowDataVector.Any())
            {
                if (!DataVectorHelper.ConvertToDoubleVector(seriesData.LowDataVector.Select(x => x.Y.Value).ToList(), out lowData))
                {
                    return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
                }
            }
            if (highData == null || lowData == null || construct)
            {
                highData = closeData;
                lowData = closeData;
            }

            int highIndex = _invalidDateIndex;
            int lowIndex = _invalidDateIndex;
            double curVal;
            bool sawFirst = false;
            double max = 0;
            // NA entries are skipped; ties use >= and <=, so the last occurrence of an extreme
            // wins. Example: closes 5, 8, 3, 8 give a high at index 3 and a low at index 2, so the
            // window runs from index 2 to index 3.
            for (int i = 0; i < highData.Count; i++)
            {
                curVal = highData[i];
                if (curVal == NA.Val)
                {
                    continue;
                }

                if (!sawFirst)
                {
                    max = curVal;
                    sawFirst = true;
                }
                if (curVal >= max)
                {
                    max = curVal;
                    highIndex = i;
                }
            }
            sawFirst = false;
            double min = 0;
            for (int i = 0; i < lowData.Count; i++)
            {
                curVal = lowData[i];
                if (curVal == NA.Val)
                {
                    continue;
                }

                if (!sawFirst)
                {
                    min = curVal;
                    sawFirst = true;
                }
                if (curVal <= min)
                {
                    min = curVal;
                    lowIndex = i;
                }
            }
            if (highIndex == _invalidDateIndex || lowIndex == _invalidDateIndex)
            {
                return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
            }
            int beginIndex;
            int endIndex;
            // Whichever extreme comes first becomes the begin, so the window always runs forward
            // in time.
            if (lowIndex < highIndex)
            {
                beginIndex = lowIndex;
                endIndex = highIndex;
            }
            else
            {
                beginIndex = highIndex;
                endIndex = lowIndex;
            }

            List<DateTime> availableDates = seriesData.DateDataVector.Select(x => x.Y.ValueAs<DateTime>()).ToList();
            if (availableDates == null)
            {
                return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
            }

            // The high and low indices come from the value vectors, so they are checked against
            // the date vector's length before being used.
            if (beginIndex < 0 || beginIndex >= availableDates.Count ||
                endIndex < 0 || endIndex >= availableDates.Count)
            {
                return new PcmDateInfo((DateTime)NA.Val, (DateTime)NA.Val);
            }

            DateTime beginDate = availableDates[beginIndex];
            DateTime endDate = availableDates[endIndex];
            return new PcmDateInfo(beginDate, endDate, beginIndex, endIndex);
        }

        private static DateTime GetFirstDate(IPcmSeriesData seriesData, ICS_Chart chart)
        {
            return GetEndpointDate(seriesData, chart, true);
        }

        private static DateTime GetLastDate(IPcmSeriesData seriesData, ICS_Chart chart)
        {
            return GetEndpointDate(seriesData, chart, false);
        }

        /// <summary>
        /// Logs and returns NA when the series, its dates or its closes are missing or empty. When
        /// the chart's zoom plot is on and its position is a date or int, the zoom extent is
        /// returned instead of a data date. Otherwise the result is the first or last date whose
        /// close is readable and not NA, falling back to the first or last date when every close is
        /// NA.
        /// </summary>
        private static DateTime GetEndpointDate(IPcmSeriesData seriesData, ICS_Chart chart, bool first)
        {
            if (seriesData == null)
            {
                AtlasLogger.Error("no series");
                return (DateTime)NA.Val;
            }

            IList<DataPoint> dateVector = seriesData.DateDataVector;
            if (dateVector == null || dateVector.Any() == false)
            {
                AtlasLogger.Error("series has no date DataVector");
                return (DateTime)NA.Val;
            }

            IList<DataPoint> closeVector = seriesData.CloseDataVector;
            if (closeVector == null || closeVector.Any() == false)
            {
                AtlasLogger.Error("series has no close data");
                return (DateTime)NA.Val;
            }

            if (chart.ZoomPlotEnabled)
            {
                var zoomPositionType = chart.ZoomPlot.ZoomExtents.ZoomExtentBegin.Position.Type;
                if (zoomPositionType == DataType.Date || zoomPositionType == DataType.Int)
                {
                    return
                        first
                            ? NaConvert.Convert<DateTime>(chart.ZoomPlot.ZoomExtents.ZoomExtentBegin.Position.Value)
                            : NaConvert.Convert<DateTime>(chart.ZoomPlot.ZoomExtents.ZoomExtentEnd.Position.Value);
                }
            }

            if (first)
            {
                int curIndex = 0;
                foreach (DataPoint date in dateVector)
                {
                    DataPoint dataPoint;
                    if (DataVectorHelper.TryGetValue(closeVector, curIndex, out dataPoint) && dataPoint.Y.Value != NA.Val)
                    {
                        return date.Y.ValueAs<DateTime>();
                    }
                    curIndex++;
                }
                return dateVector.First().Y.ValueAs<DateTime>();
            }
            else
            {
                // The backward walk pairs dates counted from the end of the date vector with
                // closes counted from the end of the close vector, so the two line up when both
                // vectors have the same length.
                int curIndex = closeVector.Count - 1;
                foreach (DataPoint date in dateVector.Reverse())
                {
                    DataPoint dataPoint;
                    if (DataVectorHelper.TryGetValue(closeVector, curIndex, out dataPoint) && dataPoint.Y.Value != NA.Val)
                    {
                        return date.Y.ValueAs<DateTime>();
                    }
                    curIndex--;
                }
                return dateVector.Last().Y.ValueAs<DateTime>();
            }
        }

        /// <summary>
        /// For ascending dates this returns an exact match, or else the nearest date after the
        /// target. The scan starts at the last date, which becomes the first candidate, and an
        /// earlier date never replaces a candidate. Example: dates 1, 3 and 5 with target 2 give
        /// index 1; target 6 gives index 2; target 0 gives index 0. Null or empty data and an NA
        /// target give -1.
        /// </summary>
        internal static int GetClosestDateIndex(DateTime targetDate, IList<DateTime> data)
        {
            if (data == null || data.Count == 0 || targetDate == NA.Val)
            {
                return -1;
            }

            TimeSpan minDistance = TimeSpan.MaxValue;
            int nearestDateIndex = -1;
            for (int i = data.Count - 1; i >= 0; i--)
            {
                if (targetDate == data[i])
                {
                    return i;
                }

                TimeSpan difference = data[i].Subtract(targetDate).Duration();
                if (difference < minDistance)
                {
                    if (data[i] < targetDate && nearestDateIndex != -1)
                    {
                        continue;
                    }
                    nearestDateIndex = i;
                    minDistance = difference;
                }
            }
            return nearestDateIndex;
        }

        /// <summary>
        /// Returns NA for a null vector or indices outside it. When indexVal is zero, 100 is added
        /// to both values first. Example: 0 and 5 become 100 and 105, a 5% change, while with a
        /// nonzero indexVal 50 to 55 is a 10% change.
        /// </summary>
        private static double GetPercentChange(IList<DataPoint> dv, int beginIndex, int endIndex, double indexVal)
        {
            if (dv == null)
            {
                return (double)NA.Val;
            }
            if (beginIndex < 0 || beginIndex >= dv.Count || endIndex < 0 || endIndex >= dv.Count)
            {
                return (double)NA.Val;
            }

            DataPoint beginDataPoint;
            DataPoint endDataPoint;
            if (DataVectorHelper.TryGetValue(dv, beginIndex, out beginDataPoint) && DataVectorHelper.TryGetValue(dv, endIndex, out endDataPoint))
            {
                double startVal = beginDataPoint.Y.ValueAs<double>();
                double endVal = endDataPoint.Y.ValueAs<double>();
                if (indexVal != 0)
                {
                    return CalcPercentChange(startVal, endVal);
                }
                return CalcPercentChange(startVal + 100, endVal + 100);
            }
            return (double)NA.Val;
        }

        /// <summary>
        /// Returns NA rather than dividing by a zero start; otherwise the result is the change as a
        /// percentage of the start value.
        /// </summary>
        private static double CalcPercentChange(double first, double last)
        {
            if (first == 0)
            {
                return (double)NA.Val;
            }

            return ((last - first) / first) * 100;
        }
        #endregion
        /// <summary>
        /// Both update hooks forward to the data factory only while PCM is enabled, so a disabled
        /// processor adds no requests to the group.
        /// </summary>
        public void RequestUpdate(DataRequestGroup fqlRequests)
        {
            if (!PcmEnabled)
                return;
            _pcmDataFactory.RequestUpdate(fqlRequests);
        }

        public void ProcessUpdate(DataRequestGroup fqlRequests)
        {
            if (!PcmEnabled)
                return;
            _pcmDataFactory.ProcessUpdate(fqlRequests);
        }

        /// <summary>
        /// Marks data as needed when its label is the PCM low or high series label, its parent is a
        /// volume series, or its parent's type is "Total Return".
        /// </summary>
        public bool IsNeeded(ICS_Data data)
        {
            Contract.Requires(null != data);
            if (data.Y.Label == PcmDataType.Low.GetSeriesLabel() ||
                data.Y.Label == PcmDataType.High.GetSeriesLabel() ||
                data.GetSeriesParent() is ICS_VolumeSeries ||
                data.GetSeriesParent().Type == "Total Return")
            {
                return true;
            }
            return false;
        }
    }
}
