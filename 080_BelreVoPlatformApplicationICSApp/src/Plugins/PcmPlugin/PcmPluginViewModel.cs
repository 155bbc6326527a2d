/*
 * Runs a performance comparison (PCM) on a price chart. Two named sliders mark a start and end
 * date, and the selected range, a comparison mode and a high/low flag are raised as a view-model
 * event for a plugin dispatcher to process. Results come back through the dispatcher's processor
 * events, which are handled on the UI thread and rebuild PcmData (setup), merge point values into
 * it (updates), move the sliders, or recalculate the range. Activation follows the chart proxy's
 * top panel flag, the mode follows the data mode and comparison identifiers, and the primary
 * series is the price series in the first plot whose ticker matches the primary active identifier.
 * Slider positions are converted between UTC dates and the chart's Julian decimal values, in the
 * host time zone for intraday data and in UTC otherwise.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Interop.WelleDorUnicode;
using log4net;

using GalaSoft.MvvmLight.Command;
using PluginDispatcher = BelreVo.Platform.Application.ICS.Model.PluginDispatcher;
using FCSliderEventFlags = BelreVo.Interop.WelleDor.FCSliderEventFlags;

// ReSharper disable once CheckNamespace
namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public class PcmPluginViewModel : PluginViewModelBase
    {
        /// <summary>
        /// Names under which the two range sliders are registered with the slider service and
        /// matched in drop events. SliderName0 is positioned at the start date and SliderName1 at
        /// the end date, but recalculation sorts their values, so the sliders can be dragged past
        /// each other.
        /// </summary>
        public const string SliderName0 = "pcmSlider0";
        public const string SliderName1 = "pcmSlider1";
        /// <summary>
        /// Chart being used for the underlying plot
        /// </summary>
        private readonly IChartWrapper _chart;
        /// <summary>
        /// Dispatcher taken from the services at construction. It is subscribed to this view
        /// model's ViewModelEvent, and this view model listens to its ProcessorEvent. Both links
        /// are removed in Dispose.
        /// </summary>
        private readonly PluginDispatcher dispatcher;
        /// <summary>
        /// The associated <see cref="PriceChartProxy"/> for the Price Chart and PCM plugin.
        /// </summary>
        private readonly PriceChartProxy _priceChartProxy;

        /// <summary>
        /// The local exchange of the current primary ticker
        /// </summary>
        private readonly BoundProperty<string> _localExchange;
        public string LocalExchange => _localExchange.Value;
        /// <summary>
        /// Instance field read in the constructor to bind _localExchange to the chart proxy's home
        /// exchange property.
        /// </summary>
        public string LocalExchangePropertyName = nameof(LocalExchange);
        /// <summary>
        /// Looked up from the services on every access instead of being stored in a field.
        /// </summary>
        private ISliderStable _sliderStable => Services.GetServiceOrThrow<ISliderStable>();
        public IntPtr ParentHwnd => Services.GetServiceOrThrow<Services.IApplicationWindow>().Handle;
        /// <summary>
        /// Comparison benchmark menu, looked up by its menu name in the static resource manager on
        /// every access.
        /// </summary>
        public BenchmarkMenu SourceBenchmarkMenu => Services.GetService<IStaticResourceManager>().BenchmarkMenus.Menus[BenchmarkMenus.BenchmarkMenuNames[BenchmarkMenus.BenchmarkMenuType.Comparison]];
        /// <summary>
        /// True only while PCM is active and the bound data mode is anything other than ABS_MODE.
        /// It is recomputed when either the data mode or the activation flag changes.
        /// </summary>
        private readonly ComputedProperty<bool> _iDWidgetVisible;
        public bool IDWidgetVisible => _iDWidgetVisible.Value;

        /// <summary>
        /// The current data start date (UTC)
        /// </summary>
        private DateTime? UtcStartDate
        {
            get => _startDate.Value;
            set => _startDate.Value = value;
        }

        /// <summary>
        /// Backing store for UtcStartDate. It stays null until activation sets it to
        /// DateTime.MinValue or a slider or date-widget change sets a real date. FetchPcmData does
        /// nothing while this or the end date is null.
        /// </summary>
        private readonly ObservableProperty<DateTime?> _startDate;

        /// <summary>
        /// The current data end date (UTC)
        /// </summary>
        private DateTime? UtcEndDate
        {
            get => _endDate.Value;
            set => _endDate.Value = value;
        }

        /// <summary>
        /// Backing store for UtcEndDate. Activation sets it to DateTime.MaxValue, so the first
        /// fetch after activating covers the widest possible range until the sliders are read back.
        /// </summary>
        private readonly ObservableProperty<DateTime?> _endDate;

        /// <summary>
        /// Bound to the chart proxy's TopPanelEnabled, so enabling the top panel is what activates
        /// PCM, and disabling it removes the sliders.
        /// </summary>
        private readonly BoundProperty<bool> _pcmActivated;

        public bool PcmActivated => _pcmActivated.Value;

        /// <summary>
        /// Called on every change of the bound activation flag. The constructor calls
        /// ActivatePcmImpl directly when the flag is already true at that point.
        /// </summary>
        private void OnPcmActivatedValueChange(object sender, ValueChangedEventArgs<bool> args)
        {
            if (PcmActivated)
                ActivatePcmImpl();
            else
                DeactivatePcmImpl();
        }
        internal IServiceProvider ServiceProvider => Services;

        /// <summary>
        /// Registers both sliders and limits the chart's slider notifications, then announces
        /// enabling, re-derives the mode and primary series, and resets the range to
        /// MinValue..MaxValue before scheduling a fetch on the model queue. SetPcmMode already
        /// requests a fetch, but it runs before the dates are reset, so it uses the earlier dates,
        /// or does nothing if they are still null.
        /// </summary>
        private void ActivatePcmImpl()
        {
            _sliderStable.AddSlider(SliderName0);
            _sliderStable.AddSlider(SliderName1);
            _chart.SetAttribute("", SetFlags.NoChanges, "SliderRasterMode", 6); //6 = second
            // Only pick and drop events are reported for sliders, and OnSliderDrop reacts only to
            // drops of the two PCM sliders.
            _chart.SetAttribute("", SetFlags.NoChanges, "SliderEventMask", FCSliderEventFlags.FC_SLIDEREVENT_PICK | FCSliderEventFlags.FC_SLIDEREVENT_DROP);
            var args = new EnablePcmEventArgs();
            RaiseViewModelEvent(this, args);
            SetPcmMode();
            SetPrimarySeriesProxy();
            // The full-range dates let the scheduled fetch pass FetchPcmData's date check even
            // when no range was chosen yet.
            UtcStartDate = DateTime.MinValue;
            UtcEndDate = DateTime.MaxValue;
            Services.GetService<ICoordinator>().ScheduleOnModel(FetchPcmData);
        }

        /// <summary>
        /// Removes both sliders and announces disabling. PcmData, the mode and the stored dates are
        /// left as they are; a later ActivatePcmImpl resets the dates.
        /// </summary>
        private void DeactivatePcmImpl()
        {
            _sliderStable.RemoveSlider(SliderName0);
            _sliderStable.RemoveSlider(SliderName1);

            var args = new DisablePcmEventArgs();
            RaiseViewModelEvent(this, args);
        }

        /// <summary>
        /// Setup order matters. All properties are created first, then change handlers are wired,
        /// then the dispatcher link, and only then the initial state is pushed (top plot
        /// benchmarks, primary series, plot hooks, mode, activation). As a result those initial
        /// calls already run through the wired handlers, for example the fetch that follows a mode
        /// change.
        /// </summary>
        public PcmPluginViewModel(PriceChartProxy chartProx, IChartWrapper fdsChart, IServiceProvider services) : base(services)
        {
            if(chartProx == null)
                throw new ArgumentNullException(nameof(chartProx));

            if(fdsChart == null)
                throw new ArgumentNullException(nameof(fdsChart));

            _priceChartProxy = chartProx;
            // Each ChartUpdateFinshEventArgs from the chart proxy forces a synchronous chart
            // refresh and requests fresh PCM data.
            _priceChartProxy.ChartEvent.Add(OnChartEvent);
            _chart = fdsChart;
            // Removed again in Dispose.
            fdsChart.SliderDrop += OnSliderDrop;

            // The top plot starts as the first plot proxy, or null when the chart has none.
            // OnPlotCollectionChange keeps it in step afterwards.
            _topPlotProx = CreateProperty("TopPlotProx", _priceChartProxy.PlotProxies.FirstOrDefault());
            _primarySeriesProx = CreateProperty<PriceSeriesProxy>("PrimarySeriesProx");

            // Also assigned again in the initial setup below when a top plot exists.
            _RelativeBenchmarkIdentifiers = CreateProperty("RelativeBenchmarkIdentifiers", TopPlotProx != null ? BenchmarkIdentifierCollection.From(TopPlotProx.RelativeBenchmarks) : null);
            // The effective frequency depends on the primary series and is also recomputed
            // explicitly after PcmData is rebuilt or updated. IsIntradayMode is derived from it as
            // Type == Intraday.
            _currentEffectiveFrequency = ComputeProperty(nameof(CurrentEffectiveFrequency), ComuteEffectiveFrequency);
            _currentEffectiveFrequency.AddDependency(this, nameof(PrimarySeriesProx));
            // The intraday flag decides which time zone GetCurrentEffectiveTimeZone returns, and
            // so how every slider position and widget time is converted.
            _isIntradayMode = TransformProperty<FrequencySetting, bool>(nameof(IsIntradayMode), this, effectiveFrequency => effectiveFrequency.Type == FrequencyType.Intraday, nameof(CurrentEffectiveFrequency));
            _isIntradayMode.ValueChanged += IsIntradayModeOnValueChanged;

            _startDate = CreateProperty<DateTime?>("StartDate");
            _endDate = CreateProperty<DateTime?>("EndDate");

            _useHiLowDates = CreateProperty<bool>("UseHiLowDates");
            // Starts as ABS_SINGLE_POINT and is overwritten by SetPcmMode during the initial
            // setup.
            _pcmMode = CreateProperty("PcmMode", PcmMode.ABS_SINGLE_POINT);

            _pcmData = CreateProperty<List<PcmData>>("PcmData");
            // Bound to the chart proxy's data mode. Each change re-derives the PCM mode, which in
            // turn requests a fetch.
            _dataMode = BindProperty<DataMode>(ICS_PriceChart.DataModePropertyName, _priceChartProxy);

            _dataMode.ValueChanged += (_, __) => SetPcmMode();
            _localExchange = BindProperty<string>(LocalExchangePropertyName, _priceChartProxy, ICS_Chart.HomeExchangePropertyName);
            _pcmActivated = BindProperty<bool>(nameof(PcmActivated), _priceChartProxy, nameof(ChartProxy.TopPanelEnabled));

            _iDWidgetVisible = ComputeProperty(nameof(IDWidgetVisible), () => PcmActivated && DataMode != DataMode.ABS_MODE);
            _iDWidgetVisible.AddDependency(this, ICS_PriceChart.DataModePropertyName);
            _iDWidgetVisible.AddDependency(this, nameof(PcmActivated));

            _priceChartProxy.PlotProxies.CollectionChanged += OnPlotCollectionChange;
            // Changing the top plot re-selects the primary series. OnPrimarySeriesChanged then
            // moves the frequency subscription to the new series.
            _topPlotProx.ValueChanged += (e, a) => SetPrimarySeriesProxy();
            _primarySeriesProx.ValueChanged += OnPrimarySeriesChanged;

            // Every mode change requests a fetch. SetPcmMode also fetches explicitly afterwards,
            // so a mode change made through it can produce two requests.
            _pcmMode.ValueChanged += (e, a) => FetchPcmData();
            // Toggling the high/low flag reads the slider positions back into the dates (this is
            // skipped while the flag is on) before fetching, so the request carries the current
            // slider range.
            _useHiLowDates.ValueChanged += (e, a) =>
                                           {
                                               RecalculateSliderData();
                                               FetchPcmData();
                                           };
            // Command exposed as BenchmarksUpdatedCommand. It forwards benchmark edits that do not
            // come from source Other to the top plot.
            _benchmarkUpdatedCommand = new RelayCommand<BenchmarkIdentifiersChangedEventArgs>(OnBenchmarkUpdatedCommandHandler);

            _pcmActivated.ValueChanged += OnPcmActivatedValueChange;
            _priceChartProxy.PropertyChanged += OnChartProxyPropertyChanged;

            //Hook up to the plugin dispatcher 
            dispatcher = services.GetService<PluginDispatcher>();
            // Outgoing events go to the dispatcher, and its results return through
            // HandleProcessorEvent, which queues all handling onto the UI thread.
            ViewModelEvent += dispatcher.HandleViewModelEvent;
            dispatcher.ProcessorEvent += HandleProcessorEvent;

            // Initial Setup
            if (TopPlotProx != null)
                RelativeBenchmarkIdentifiers = BenchmarkIdentifierCollection.From(TopPlotProx.RelativeBenchmarks);

            // Pushes the initial state through the same methods that the change handlers use
            // later.
            SetPrimarySeriesProxy();
            HookUpToTopPlot();
            SetPcmMode();

            // Needed because ActivatePcmImpl otherwise only runs from the activation flag's change
            // handler.
            if (PcmActivated)
                ActivatePcmImpl();


            // Time zone changes are delivered on the UI thread and only touch a PcmData list with
            // exactly one entry.
            Services.GetServiceOrThrow<IHostSettingsService>().Subscribe(nameof(IHostSettingsService.TimeZone),OnTimeZoneChanged,ThreadType.UI);
        }

        /// <summary>
        /// Copies the new host time zone onto the only PcmData entry when the list holds exactly
        /// one. No refetch is requested.
        /// </summary>
        private void OnTimeZoneChanged(object sender, PropertyChangedEventArgs e)
        {
            if (PcmData == null)
                return;

            if (PcmData.Count != 1)
                return; // Comparison On or Off -> did make no difference

            var absoluteSingleData = PcmData[0];

            var hostSettingsService = Services.GetServiceOrThrow<IHostSettingsService>();
            absoluteSingleData.TimeZone = hostSettingsService.TimeZone;

        }
        /// <summary>
        /// Pushes the new intraday flag onto the only PcmData entry when the list holds exactly one
        /// and that entry is not null.
        /// </summary>
        private void IsIntradayModeOnValueChanged(object sender, ValueChangedEventArgs<bool> valueChangedEventArgs)
        {
            if (PcmData == null)
                return;

            if (PcmData.Count != 1)
                return; // Comparison On or Off -> did make no difference

            var absoluteSingleData = PcmData[0];
            if (absoluteSingleData == null)
                return;
         

            absoluteSingleData.IsIntradayMode = valueChangedEventArgs.NewValue; // Use event value as IsIntradayMode could be changed but not recomputed at this point in time. Event value is never the problem because the order is queued.

        }

        private readonly ComputedProperty<FrequencySetting> _currentEffectiveFrequency;

        private FrequencySetting CurrentEffectiveFrequency => _currentEffectiveFrequency.Value;

        /// <summary>
        /// Uses the primary series' own frequency, unless there is no primary series or its
        /// frequency is FrequencySetting.ChartFrequency; in those cases the chart proxy's frequency
        /// applies. Example: a series set to ChartFrequency on a chart with an intraday frequency
        /// yields an intraday setting, so IsIntradayMode becomes true.
        /// </summary>
        private FrequencySetting ComuteEffectiveFrequency()
        {
            return (PrimarySeriesProx == null || PrimarySeriesProx.Frequency == FrequencySetting.ChartFrequency)? _priceChartProxy.Frequency : PrimarySeriesProx.Frequency;
        }

        /// <summary>
        /// Detaches the slider drop handler, the time zone subscription and both dispatcher links.
        /// It removes both sliders whether or not PCM was active.
        /// </summary>
        public override void Dispose()
        {
            _chart.SliderDrop -= OnSliderDrop;
            Services.GetServiceOrThrow<IHostSettingsService>().Unsubscribe(nameof(IHostSettingsService.TimeZone), OnTimeZoneChanged,ThreadType.UI);
            //Undo hook up to the plugin dispatcher 
            ViewModelEvent -= dispatcher.HandleViewModelEvent;
            dispatcher.ProcessorEvent -= HandleProcessorEvent;
            _sliderStable.RemoveSlider(SliderName0);
            _sliderStable.RemoveSlider(SliderName1);
        }

        /// <summary>
        /// Ignored unless both dates are given. Otherwise the dates are stored and passed to
        /// MoveSliders, which moves the chart sliders only while PCM is active.
        /// </summary>
        public void SetDates(DateTime? start, DateTime? end)
        {
            if(start == null || end == null)
                return;

            UtcStartDate = start.Value;
            UtcEndDate = end.Value;
            MoveSliders(UtcStartDate, UtcEndDate);
        }

        /// <summary>
        /// Every processor result is handled on the UI thread through the coordinator, and unknown
        /// event types are ignored. A recalculate request leaves high/low mode, re-reads the
        /// sliders and refetches. A move request repositions the sliders only while PCM is active.
        /// PCM results are merged into PcmData, and setup events rebuild PcmData for the current
        /// mode.
        /// </summary>
        public void HandleProcessorEvent(object source, ProcessorEventArgs e)
        {
            Services.GetServiceOrThrow<ICoordinator>()
                .ScheduleOnUI(() =>
                              {
                                  if (e is RecalculateSliderEventArgs)
                                  {
                                      // When the flag was on, clearing it runs its change handler,
                                      // which already recalculates and fetches; the explicit calls
                                      // below then repeat that work.
                                      UseHiLowDates = false;
                                      RecalculateSliderData();
                                      FetchPcmData();
                                  }
                                  else if (e is MoveSliderEventArgs args)
                                  {
                                      if (PcmActivated)
                                          MoveSliders(args.StartDate, args.EndDate);
                                  }
                                  else if (e is PcmProcessorEventArgs args2)
                                      UpdatePcmData(args2);
                                  else if (e is SetupPcmViewEventArgs args3)
                                      SetupPcmView(args3);
                              });
        }

        /// <summary>
        /// Intraday data is positioned in the host settings time zone, all other frequencies in
        /// UTC.
        /// </summary>
        private TimeZoneInfo GetCurrentEffectiveTimeZone()
        {
            
            return IsIntradayMode? Services.GetServiceOrThrow<IHostSettingsService>().TimeZone : TimeZoneInfo.Utc;
        }
        /// <summary>
        /// The dates are stored even while PCM is inactive, so RefreshSliders can reapply them
        /// later. The chart sliders are moved and the chart refreshed only while PCM is active. A
        /// null date leaves everything unchanged.
        /// </summary>
        private void MoveSliders(DateTime? start, DateTime? end)
        {
            // Compute in UTC
            if (start == null || end == null)
                return;

            UtcStartDate = start;
            UtcEndDate = end;

            // Convert the passed in parameters as UTC to fds time before attempting to set the sliders.
            if (PcmActivated)
            {
                SetSliderPosition(SliderName0, start.Value);
                SetSliderPosition(SliderName1, end.Value);
                _chart.Refresh();
            }
        }

        /// <summary>
        /// Reapplies the stored range. It is called after data updates and primary series frequency
        /// changes, which can change where those dates fall on the chart.
        /// </summary>
        public void RefreshSliders()
        {
            MoveSliders(UtcStartDate, UtcEndDate);
        }

        //PCM VIEW
        /// <summary>
        /// Setup PcmMode/headers/columns
        /// </summary>
        private void SetupPcmView(SetupPcmViewEventArgs e)
        {
            // Builds a fresh PcmData object for the current mode from the setup event. The list is
            // replaced only when the existing single entry differs according to SameFields, so
            // values already merged into an unchanged layout are kept.
            var primaryTick = e.Primary.Ticker;
            var primaryName = e.Primary.CompanyName;
            var comps = e.Comps;
            var benchTick = e.Benchmark.Ticker;
            var benchName = e.Benchmark.CompanyName;

            switch (PcmMode)
            {
                case PcmMode.ABS_SINGLE_POINT:
                    // Both single modes carry only the primary ticker, its fetched currency and
                    // the benchmark name. IdName is set to the ticker, not the company name.
                    var absSinglePointData = new AbsoluteSinglePointData(Services)
                                             {
                                                 //Data fields are generally tickers and benchmark names, but realtively always the respective identifierar values in fid representation
                                                 Ticker = primaryTick, 
                                                 IdName = primaryTick,
                                                 Currency = e.Primary.FetchedCurrencyName,
                                                 BenchmarkName = benchName
                                             };
                    // Replaced when there is no list, the list does not hold exactly one entry, or
                    // the fields differ.
                    if (PcmData == null || PcmData.Count != 1 || !PcmData[0].SameFields(absSinglePointData))
                    {
                        var t = new List<PcmData>();
                        t.Add(absSinglePointData);
                        PcmData = t;
                    }
                    break;
                case PcmMode.ABS_SINGLE_RANGE:
                    var absSingleRangeData = new AbsoluteSingleRangeData(Services)
                                             {
                                                 //Data fields are generally tickers and benchmark names, but realtively always the respective identifier ar values in fid representation
                                                 Ticker = primaryTick, 
                                                 IdName = primaryTick,
                                                 Currency = e.Primary.FetchedCurrencyName,
                                                 BenchmarkName = benchName
                                             };
                    if (PcmData == null || PcmData.Count != 1 || !PcmData[0].SameFields(absSingleRangeData))
                    {
                        var t = new List<PcmData>();
                        t.Add(absSingleRangeData);
                        PcmData = t;
                    }
                    break;
                case PcmMode.ABS_MUTLI:
                    // Comparisons are added first in event order, then the primary is inserted at
                    // index 0, and the benchmark goes into its own list. Example: comps A and B
                    // with primary P give the entries P, A, B. The current stored range is also
                    // copied onto this object.
                    var absMultipleData = new AbsoluteMultipleData(Services);
                    foreach (var tick in comps)
                    {
                        var entry = new AbsoluteMultipleDataEntry
                                    {
                                        //Data fields are generally tickers and benchmark names, but realtively always the respective identifier ar values in fid representation
                                        // Entries contains all comparison identifiers, BenchmarkEntry only consists of a max of one benchmark identifier                                        
                                        Ticker = tick.Ticker,
                                        IdName = tick.CompanyName
                                    };
                        absMultipleData.Entries.Add(entry);
                    }
                    var primaryEntry = new AbsoluteMultipleDataEntry();
                    primaryEntry.Ticker = primaryTick;
                    primaryEntry.IdName = primaryName;
                    absMultipleData.Entries.Insert(0, primaryEntry);

                    var benchmarkEntry = new AbsoluteMultipleDataEntry();
                    benchmarkEntry.Ticker = benchTick;
                    absMultipleData.BenchmarkEntry.Add(benchmarkEntry);
                    absMultipleData.BeginDate = UtcStartDate.Value;
                    absMultipleData.EndDate = UtcEndDate.Value;

                    if (PcmData == null || PcmData.Count != 1 || !PcmData[0].SameFields(absMultipleData))
                    {
                        var t = new List<PcmData>();
                        t.Add(absMultipleData);
                        PcmData = t;
                    }
                    break;
                case PcmMode.IND_REL:
                    // Uses the same primary-first layout as multi mode, but adds a benchmark entry
                    // only when the benchmark series is visible.
                    var indRelData = new IndRelData(e.IsBenchmarkSeriesVisible, Services);
                    foreach (var tick in comps)
                    {
                        var entry1 = new DataEntry
                                     {
                                         //Data fields are generally tickers and benchmark names, but realtively always the respective identifier ar values in fid representation
                                         // Entries contains all comparison identifiers, BenchmarkEntry only consists of a max of one benchmark identifier                                     
                                         Ticker = tick.Ticker,
                                         IdName = tick.CompanyName
                                     };

                        indRelData.Entries.Add(entry1);
                    }
                    var primaryEntry2 = new DataEntry
                                       {
                                           //Primary entry is always inserted at first position, allowing assumptions on it everywhere
                                           Ticker = primaryTick,
                                           IdName = primaryName
                                       };
                    indRelData.Entries.Insert(0, primaryEntry2);

                    if (e.IsBenchmarkSeriesVisible)
                    {
                        var benchEntry2 = new DataEntry
                                          {
                                              Ticker = benchTick
                                          };

                        indRelData.BenchmarkEntry.Add(benchEntry2);
                    }
                    if (PcmData == null || PcmData.Count != 1 || !PcmData[0].SameFields(indRelData))
                    {
                        var t = new List<PcmData>();
                        t.Add(indRelData);
                        PcmData = t;
                    }
                    break;
                default:
                    AtlasLogger.Warn($"Attempted to switch to an invalid PcmMode: {PcmMode}");
                    return;
            }
            // A newly built object does not receive the intraday flag from
            // IsIntradayModeOnValueChanged. So the effective frequency is recomputed and the
            // resulting flag is copied onto the first entry here.
            _currentEffectiveFrequency.Recompute();

            if (PcmData.Any() && PcmData[0] != null)
                PcmData[0].IsIntradayMode = IsIntradayMode;
        }

        /// <summary>
        /// Requires exactly one PcmData object and throws otherwise, including for an empty list.
        /// Points are merged into that object according to the mode. The list is then copied into a
        /// new list instance and reassigned, so the property is set to a different list even though
        /// the contained object is the same.
        /// </summary>
        private void UpdatePcmData(PcmProcessorEventArgs e)
        {
            if (PcmData.Count != 1)
            {
                var exception = new ArgumentException("Not enough args provided");
                AtlasLogger.Error(exception);
                throw exception;
            }

            // ReSharper disable once ConvertIfStatementToReturnStatement
            if (PcmMode == PcmMode.ABS_SINGLE_POINT)
            {
                UpdateAbsoluteSingle(e);
            }
            else if (PcmMode == PcmMode.ABS_SINGLE_RANGE)
            {
                UpdateAbsoluteSingle(e);
            }
            else if (PcmMode == PcmMode.ABS_MUTLI)
            {
                UpdateAbsoluteMultiple(e);
            }
            else if (PcmMode == PcmMode.IND_REL)
            {
                UpdateIndRel(e);
            }
            else
            {
                AtlasLogger.Warn($"Attempted to switch to an invalied PCM mode: {PcmMode}");
                return;
            }

            // The contained PcmData object is shared between the old and the new list; only the
            // list instance changes.
            var list = new List<PcmData>(PcmData);
            PcmData = list;
            
            // Sliders are reapplied after every update, because new data can change where the
            // stored dates land on the chart.
            _currentEffectiveFrequency.Recompute();
            RefreshSliders();
        }

        /// <summary>
        /// Points whose IdName equals the benchmark name update the benchmark change; all other
        /// points update the primary values. Returns without changes when the first entry is not an
        /// AbsoluteSingleData.
        /// </summary>
        private void UpdateAbsoluteSingle(PcmProcessorEventArgs e)
        {
            var data = PcmData[0] as AbsoluteSingleData;
            if (data == null)
                return;

            foreach (var value in e.Points)
            {
                if (value.IdName == data.BenchmarkName)
                {
                    data.UpdateBenchmarkChange(value);
                }
                else
                {
                    data.Update(value);
                }
            }
        }

        /// <summary>
        /// Every point goes to the same object's Update, with no filtering here. Returns without
        /// changes when the first entry is not an AbsoluteMultipleData.
        /// </summary>
        private void UpdateAbsoluteMultiple(PcmProcessorEventArgs e)
        {
            var data = PcmData[0] as AbsoluteMultipleData;
            if (data == null)
                return;
            foreach (var value in e.Points)
                data.Update(value);
        }

        /// <summary>
        /// Every point goes to the same object's Update. Returns without changes when the first
        /// entry is not an IndRelData.
        /// </summary>
        private void UpdateIndRel(PcmProcessorEventArgs e)
        {
            var data = PcmData[0] as IndRelData;
            if (data == null)
                return;

            foreach (var value in e.Points)
                data.Update(value);
        }

        public bool IsIntradayMode => _isIntradayMode.Value;

        private readonly TransformedProperty<FrequencySetting, bool> _isIntradayMode;

        /// <summary>
        /// Prepares the date widget. Relative date types are filtered out, and missing dates become
        /// NA values. In intraday mode, the time of day of the stored UTC dates is converted to the
        /// host time zone before display.
        /// </summary>
        internal DateTimeWidgetViewModel BuildDateTimeDialogContext()
        {
            var contextRelativeDates =
                ContextRelativeDate.DefaultFQLCompatibleDates.Where(n => n.DateType != DateType.Relative)
                .ToList();
            var startDate = UtcStartDate ?? NA.NAFromT<DateTime>();

            var endDate = UtcEndDate ?? NA.NAFromT<DateTime>();

            if (IsIntradayMode)
            {
                startDate = startDate.ConvertTimeOfDayOnlyFromUtc(Services.GetServiceOrThrow<IHostSettingsService>().TimeZone);
                endDate = endDate.ConvertTimeOfDayOnlyFromUtc(Services.GetServiceOrThrow<IHostSettingsService>().TimeZone);
            }

            return new DateTimeWidgetViewModel(startDate, endDate, contextRelativeDates, IsIntradayMode, ServiceProvider);
        }

        /// <summary>
        /// Reacts only to drops of the two PCM sliders. A manual drop leaves high/low mode, reads
        /// the new positions into the dates and refetches.
        /// </summary>
        public void OnSliderDrop(object sender, SliderDropEventArgs e)
        {
            if (e.SliderName == SliderName0 ||
                e.SliderName == SliderName1)
            {
                UseHiLowDates = false;
                RecalculateSliderData();
                FetchPcmData();
            }
        }

        /// <summary>
        /// While high/low mode is on, slider positions are not read back, so the stored dates stay
        /// as last set.
        /// </summary>
        private void RecalculateSliderData()
        {
            // sanity check
            if (UseHiLowDates)
                return;

            var str0 = GetSliderPosition(SliderName0);
            var str1 = GetSliderPosition(SliderName1);
            RecalculateSliderDataImpl(str0, str1);
        }

        /// <summary>
        /// Resolves the x data presenter of the primary series through its series presenter's
        /// XDataChildName. Returns null when there is no primary series, no series name, no series
        /// presenter or no child name.
        /// </summary>
        private FdsChartDataPresenter GetPrimarySeriesXDataPresenter()
        {
            if(PrimarySeriesProx == null || PrimarySeriesProx.Name == null) return null;
            var seriesPresenter = FdsChartSeriesPresenter.CreateConnectedPresenter(ServiceProvider, PrimarySeriesProx.Name);
            if(seriesPresenter == null || string.IsNullOrEmpty(seriesPresenter.XDataChildName)) return null;
            return FdsChartDataPresenter.CreateConnectedPresenter(ServiceProvider, seriesPresenter.XDataChildName);
        }

        //If there is a dimensional x data presenter, always use the primary as its source. The amount of series presenters might be different from the reverse.
        private string GetSliderPosition(string slider)
        {
            // Returns an empty string without a primary series; otherwise it asks the chart for
            // the slider's position relative to the primary series. When the x data are index
            // values, a numeric result is used as an index into the presenter's data, and
            // out-of-range indices fall back to the first value or an empty string. Example: "2.7"
            // on five values returns the element at index 2, because the cast truncates.
            if (PrimarySeriesProx == null)
                return string.Empty;
            
            object sliderArgs = new[] { slider, PrimarySeriesProx.Name };
            var result = _chart.ObjectAction<string>("", ActionFlags.ACTION_KEEP_SERIES, "GetSliderSeriesPosition", sliderArgs);

            double dbl;
            var xDP = GetPrimarySeriesXDataPresenter();
            if(xDP != null && xDP.TreatDataAsIndexValues && double.TryParse(result, out dbl))
            {
                var data = xDP.Data;
                if(dbl < 0 || dbl >= data.Count())
                    return (data.FirstOrDefault() ?? string.Empty).ToString();
                return data.ElementAt((int)dbl).ToString();
            }

            return result;
        }

        private void SetSliderPosition(string slider, DateTime desiredPosition)
        {
            if (PrimarySeriesProx == null)
                return;

            // Converts the UTC date to the chart's Julian decimal in the effective time zone. For
            // index-valued x data, the value is then mapped to an index below.
            var pos = desiredPosition.ToAlvatecChartJulianDecimal(GetCurrentEffectiveTimeZone());

            var xDP = GetPrimarySeriesXDataPresenter();
            if(xDP != null && xDP.TreatDataAsIndexValues)
            {
                // Finds the first data value that compares greater than the search value, using
                // ordinal comparison of the converted strings, and takes the index before it. If
                // no value is greater, the position is the count. Example: data "10", "20", "30"
                // with search "25" stops at "30" at index 2 and gives 1; a search below every
                // value gives -1.
                var searchValue = NaConvert.Convert<string>(pos);

                var found = false;
                var index = 0;
                foreach (var val in xDP.Data)
                {
                    if(string.Compare(searchValue, NaConvert.Convert<string>(val), StringComparison.Ordinal) < 0)
                    {
                        pos = index - 1;
                        found = true;
                        break;

                    }
                    index++;
                }

                if(!found)
                    pos = index;
            }

            _sliderStable.SetSliderPosition(slider, pos);
        }

        /// <summary>
        /// Parses both slider strings and treats NA as missing. Two different values become start
        /// and end as min and max, so either slider may mark the start. Equal values put the
        /// sliders back at the stored range and leave the dates unchanged. If either value is
        /// missing, 0 replaces a missing start and 100000.0 a missing end before conversion in the
        /// effective time zone.
        /// </summary>
        private void RecalculateSliderDataImpl(string sliderStr0, string sliderStr1)
        {
            double? slider0 = NaConvert.Convert<double>(sliderStr0);
            double? slider1 = NaConvert.Convert<double>(sliderStr1);

            if (slider0.Value == NA.Val)
                slider0 = null;
            if (slider1.Value == NA.Val)
                slider1 = null;

            var timeZone = GetCurrentEffectiveTimeZone();

            if (slider0.HasValue && slider1.HasValue)
            {
                if (slider0 == slider1)
                {
                    MoveSliders(UtcStartDate, UtcEndDate);
                    return;
                }

                UtcStartDate = Math.Min(slider0.Value, slider1.Value).FromAlvatecChartJulianDecimal(timeZone);
                UtcEndDate = Math.Max(slider0.Value, slider1.Value).FromAlvatecChartJulianDecimal(timeZone);
            }
            // single modes go from start to end
            else
            {
                UtcStartDate = (slider0 ?? 0).FromAlvatecChartJulianDecimal(timeZone);
                UtcEndDate = (slider1 ?? 100000.0).FromAlvatecChartJulianDecimal(timeZone);
            }
        }

        /// <summary>
        /// Index positions shared by the four-element date and time lists built in
        /// OnDateWidgetClose and read in OnAbsoluteDatesResolved.
        /// </summary>
        private enum Dates
        {
            PcmStart,
            PcmEnd,
            ChartStart,
            ChartEnd
        }

        /// <summary>
        /// Adds the matching time of day to each resolved date and stops if any result is NA. A
        /// reversed PCM range is swapped, and an empty one is ignored. If the PCM range reaches
        /// outside the chart range, the chart range is widened first, and the PCM dates are applied
        /// only after the chart tasks finish. Example: a chart covering days 10 to 50 with a PCM
        /// range of 5 to 20 moves the chart start to day 5, then sets the PCM range and fetches.
        /// </summary>
        private void OnAbsoluteDatesResolved(IList<string> resolvedDates,IList<DateTime> times)
        {
            // Build a list of DateTimes
            var temp = resolvedDates.Select(DateTimeExtensions.FromyyyyMMddToDateTime).ToList();

            var pcmStart = temp[(int)Dates.PcmStart];
            var pcmEnd = temp[(int)Dates.PcmEnd];
            var chartStart = temp[(int)Dates.ChartStart];
            var chartEnd = temp[(int)Dates.ChartEnd];

            pcmStart += times[(int)Dates.PcmStart].TimeOfDay;
            pcmEnd += times[(int)Dates.PcmEnd].TimeOfDay;
            chartStart += times[(int)Dates.ChartStart].TimeOfDay;

            var chartEndTZspecific = chartEnd + times[(int)Dates.ChartEnd].TimeOfDay;

            if (pcmStart == NA.Val || pcmEnd == NA.Val || chartStart == NA.Val || chartEndTZspecific == NA.Val)
                return;

            if (pcmStart > pcmEnd)
            {
                var tmp = pcmEnd;
                pcmEnd = pcmStart;
                pcmStart = tmp;
            }
            else if (pcmStart == pcmEnd)
                return;

            // check chart dates
            var shouldResolveChart = false;
            if (pcmStart < chartStart)
            {
                chartStart = pcmStart;
                shouldResolveChart = true;
            }
            if (pcmEnd > chartEndTZspecific)
            {
                chartEndTZspecific = pcmEnd;
                shouldResolveChart = true;
            }

            if (shouldResolveChart)
            {
                // The continuation is requested only for the case where the start, end and update
                // tasks all ran to completion.
                Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(
                                                                        Tasks.WhenAll(new Task[]
                                                                                      {
                                                                                          _priceChartProxy.SetStartDateAsync(new ContextRelativeDate(chartStart)),
                                                                                          _priceChartProxy.SetEndDateAsync(new ContextRelativeDate(chartEndTZspecific)),
                                                                                          _priceChartProxy.GenerateUpdateAsyncTask()
                                                                                      }),
                                                                        () =>
                                                                        {
                                                                            UseHiLowDates = false;
                                                                            SetDates(pcmStart, pcmEnd);
                                                                            FetchPcmData();
                                                                        },
                                                                        TaskContinuationOptions.OnlyOnRanToCompletion);
            }
            else
            {
                UseHiLowDates = false;
                SetDates(pcmStart, pcmEnd);
                FetchPcmData();
            }
        }

        /// <summary>
        /// Collects four FQL date strings: the PCM start and end from the widget, and the chart
        /// start and end from the proxy. It resolves them asynchronously through the chart proxy
        /// and hands them, with their times of day, to OnAbsoluteDatesResolved on the UI thread.
        /// </summary>
        internal void OnDateWidgetClose(DateTimeWidgetViewModel widgetContext)
        {
            var dates = new List<string>
                        {
                            string.Empty,
                            string.Empty,
                            string.Empty,
                            string.Empty
                        };
            dates[(int)Dates.PcmStart] = widgetContext.StartDate.SelectedDate.GetFqlCompliantString();
            dates[(int)Dates.PcmEnd] = widgetContext.EndDate.SelectedDate.GetFqlCompliantString();
            dates[(int)Dates.ChartStart] = _priceChartProxy.StartDate.GetFqlCompliantString();
            dates[(int)Dates.ChartEnd] = _priceChartProxy.EndDate.GetFqlCompliantString();

            var defaultTime = new DateTime();
            var times = new List<DateTime> 
                        { 
                            defaultTime, defaultTime, defaultTime, defaultTime
                        };
            // PCM times are converted from the effective time zone to UTC. Chart times default to
            // midnight for the start and 23:59:59.999 for the end when the proxy dates carry no
            // time, so a date-only chart end covers its whole last day.
            times[(int)Dates.PcmStart] = widgetContext.StartTime.ConvertTimeOfDayOnlyToUtc(GetCurrentEffectiveTimeZone());
            times[(int)Dates.PcmEnd] = widgetContext.EndTime.ConvertTimeOfDayOnlyToUtc(GetCurrentEffectiveTimeZone());


            if (! _priceChartProxy.StartDate.TryGetTime(out var chartStart))
                chartStart = TimeSpan.FromHours(0);

            if (! _priceChartProxy.EndDate.TryGetTime(out var chartEnd))
                chartEnd = new TimeSpan(0, 23, 59, 59, 999);

            times[(int)Dates.ChartStart] = DateTime.MinValue + chartStart;
            times[(int)Dates.ChartEnd] = DateTime.MinValue + chartEnd;

            var datesResolveTask = _priceChartProxy.AbsoluteDatesFromRelativeAsync(dates);
            Services.GetService<ICoordinator>()
                .ContinueOnUI(datesResolveTask, resolvedDates => OnAbsoluteDatesResolved(resolvedDates, times), TaskContinuationOptions.OnlyOnRanToCompletion);
        }


        /// <summary>
        /// Raises a fetch request only when PCM is active, the primary identifier is not empty and
        /// both dates exist. The request carries the mode, the UTC range and the high/low flag, and
        /// results come back through HandleProcessorEvent.
        /// </summary>
        public void FetchPcmData()
        {
            if (!PcmActivated || _priceChartProxy.PrimaryActiveIdentifier == string.Empty ||
                !(UtcStartDate.HasValue && UtcEndDate.HasValue))
                return;

            var args = new PcmViewModelEventArgs
            {
                PcmMode = PcmMode,
                StartEndDates = new ChartDatePair(UtcStartDate, UtcEndDate),
                UseHiLowDates = UseHiLowDates
            };
            RaiseViewModelEvent(this, args);
        }

        private void OnChartEvent(object sender, ICS_ChartEventArgs args)
        {
            // This fixes PGP 11129: PCM off by 1 when data update is delayed.  Data updates only arrive after all ICS views
            //   finish rendering, which takes plenty of time on big, multichart layouts with RT.  Sometimes the updates even
            //   arrive after all ICS views have handled a ChartEndEventArgs.  This fix forces an extra, slider refresh every
            //   time a new price update arrives, although, later updates might force another refresh as slider indices catch
            //   up.  For delayed RT, our original "synchronous" software solution was fully robust.  This newer fix is not.
            if (args is ChartUpdateFinshEventArgs)
            {
                // Prepare sliders for existing dimensions and upcomming ones that might arrive with the same update message and our ServeTablesView.
                _chart.ForceSynchronousRefresh();

                FetchPcmData();
            }
        }

        public BenchmarkIdentifierCollection RelativeBenchmarkIdentifiers
        {
            get => _RelativeBenchmarkIdentifiers.Value;
            set => _RelativeBenchmarkIdentifiers.Value = value;
        }
        private readonly ObservableProperty<BenchmarkIdentifierCollection> _RelativeBenchmarkIdentifiers;

        /// <summary>
        /// The associated <see cref="PlotProxy"/>
        /// </summary>
        private PlotProxy TopPlotProx
        {
            get => _topPlotProx.Value;
            set => _topPlotProx.Value = value;
        }
        private readonly ObservableProperty<PlotProxy> _topPlotProx;


        /// <summary>
        /// Re-evaluates the top plot as the first plot proxy and does nothing if it is the same
        /// object. When there was an old plot, its benchmark subscription is removed, and the
        /// method stops unless the new top plot holds a price series. Otherwise the new plot's
        /// benchmarks are read, its collections are hooked, and PCM is reactivated if it is active
        /// and replaced an old plot.
        /// </summary>
        private void OnPlotCollectionChange(object s, EventArgs a)
        {
            var oldTopPlot = TopPlotProx;
            TopPlotProx = _priceChartProxy.PlotProxies.FirstOrDefault();

            if (oldTopPlot == TopPlotProx)
                return;

            if (oldTopPlot != null)
            {
                oldTopPlot.RelativeBenchmarks.CollectionChanged -= OnRelativeBenchmarksChange;
                if (TopPlotProx == null || !TopPlotProx.Series.Any(ser => ser is PriceSeriesProxy))
                    return;
            }

            if (TopPlotProx != null)
            {
                OnRelativeBenchmarksChange(null, null);

                HookUpToTopPlot();

                RelativeBenchmarkIdentifiers = BenchmarkIdentifierCollection.From(TopPlotProx.RelativeBenchmarks);

                if (oldTopPlot != null && PcmActivated)
                    ActivatePcmImpl();
            }
        }

        /// <summary>
        /// Subscribes to the top plot's series and benchmark collections. Series changes re-select
        /// the primary series, and benchmark changes rebuild RelativeBenchmarkIdentifiers.
        /// </summary>
        private void HookUpToTopPlot()
        {
            if (TopPlotProx == null)
                return;

            TopPlotProx.Series.CollectionChanged += (_, arg) => SetPrimarySeriesProxy();
            TopPlotProx.RelativeBenchmarks.CollectionChanged += OnRelativeBenchmarksChange;
        }

        public ICommand BenchmarksUpdatedCommand => _benchmarkUpdatedCommand;

        private readonly RelayCommand<BenchmarkIdentifiersChangedEventArgs> _benchmarkUpdatedCommand;

        /// <summary>
        /// Changes with source Other are ignored. Any other source passes the new identifiers to
        /// the top plot as relative benchmarks, and the returned task is not awaited.
        /// </summary>
        private void OnBenchmarkUpdatedCommandHandler(BenchmarkIdentifiersChangedEventArgs args)
        {
            if (args.Source == BenchmarkIdentifiersChangedSource.Other)
                return;

            var mappedNewValue = args.NewValue.ToInfos().ToList();
            if (TopPlotProx != null)
                TopPlotProx.SetRelativeBenchmarksAsync(mappedNewValue);
        }

        /// <summary>
        /// While PCM is active, only frequency changes of the primary series matter. They
        /// reposition the sliders for the new frequency and refetch.
        /// </summary>
        private void PrimarySeriesPropertyChanged(object s, PropertyChangedEventArgs args)
        {
            if (!PcmActivated)
                return;

            if (args.PropertyName == "Frequency")
            {
                RefreshSliders();
                FetchPcmData();
            }
        }

        /// <summary>
        /// While PCM is active, chart frequency and primary identifier changes refetch. Comparison
        /// identifier changes re-derive the mode first, because the mode depends on whether
        /// comparisons exist.
        /// </summary>
        private void OnChartProxyPropertyChanged(object s, PropertyChangedEventArgs args)
        {
            if (!PcmActivated)
                return;

            switch (args.PropertyName)
            {
                case "Frequency":
                {
                    FetchPcmData();
                }
                    return;
                case "PrimaryIdentifiersState":
                {
                    FetchPcmData();
                }
                return;
                case "ComparisonIdentifiersState":
                {
                    SetPcmMode(); // Update PcmMode manually since datamode is not changed
                    FetchPcmData();
                }
                break;
            }
        }

        /// <summary>
        /// Rebuilds the benchmark collection from the current top plot. OnPlotCollectionChange
        /// calls it only after TopPlotProx has been set to a non-null plot.
        /// </summary>
        private void OnRelativeBenchmarksChange(object s, NotifyCollectionChangedEventArgs args)
        {
            RelativeBenchmarkIdentifiers = BenchmarkIdentifierCollection.From(TopPlotProx.RelativeBenchmarks);
        }

        /// <summary>
        /// Get the <see cref="PriceSeriesProxy"/> of the primary identifier
        /// </summary>
        private PriceSeriesProxy PrimarySeriesProx
        {
            get => _primarySeriesProx.Value;
            set => _primarySeriesProx.Value = value;
        }

        /// <summary>
        /// Picks the first price series in the top plot whose ticker equals the chart's primary
        /// active identifier. With no top plot the primary series becomes null; when no series
        /// matches, the previous value is kept.
        /// </summary>
        private void SetPrimarySeriesProxy()
        {
            if (TopPlotProx == null)
            {
                PrimarySeriesProx = null;
                return;
            }

            foreach (var prox in TopPlotProx.Series.Where(prox => prox is PriceSeriesProxy).Cast<PriceSeriesProxy>())
            {
                if (prox.Ticker == _priceChartProxy.PrimaryActiveIdentifier)
                {
                    PrimarySeriesProx = prox;
                    break;
                }
            }
        }
        private readonly ObservableProperty<PriceSeriesProxy> _primarySeriesProx;

        private readonly BoundProperty<DataMode> _dataMode;

        private DataMode DataMode => _dataMode.Value;

        private readonly ObservableProperty<PcmMode> _pcmMode;

        public PcmMode PcmMode
        {
            get => _pcmMode.Value;
            set
            {
                // Modes that do not support high/low clear UseHiLowDates before the new mode is
                // stored. The flag's handler therefore runs its recalculation and fetch before the
                // mode's own fetch.
                if (!value.SupportsHiLowMode())
                    UseHiLowDates = false;                

                _pcmMode.Value = value;
            }
        }

        /// <summary>
        /// Moves the PrimarySeriesPropertyChanged subscription from the old series to the new one,
        /// so only the current primary series triggers slider refreshes.
        /// </summary>
        private void OnPrimarySeriesChanged(object sender, ValueChangedEventArgs<PriceSeriesProxy> args)
        {
            if (args.OldValue != null)
                args.OldValue.PropertyChanged -= PrimarySeriesPropertyChanged;

            if (args.NewValue != null)
                args.NewValue.PropertyChanged += PrimarySeriesPropertyChanged;
        }

        /// <summary>
        /// In Edit data mode, the mode becomes ABS_MUTLI when comparison identifiers exist and
        /// ABS_SINGLE_POINT otherwise, including when the comparison state is null. Every other
        /// data mode gives IND_REL. This method never selects ABS_SINGLE_RANGE, and it ends with a
        /// fetch.
        /// </summary>
        private void SetPcmMode()
        {
            if (DataMode == DataMode.Edit)
            {
                if (_priceChartProxy.ComparisonIdentifiersState == null)
                    PcmMode = PcmMode.ABS_SINGLE_POINT;
                else
                    PcmMode = _priceChartProxy.ComparisonIdentifiersState.Identifiers.Any() ? PcmMode.ABS_MUTLI : PcmMode.ABS_SINGLE_POINT;
            }
            else
            {
                PcmMode = PcmMode.IND_REL;
            }

            FetchPcmData();
        }

        /// <summary>
        /// Whether or not the high/low mode is on
        /// </summary>
        public bool UseHiLowDates
        {
            get => _useHiLowDates.Value;
            set => _useHiLowDates.Value = value;
        }

        private readonly ObservableProperty<bool> _useHiLowDates;

        /// <summary>
        /// The key viewmodel for the Performance Comparison Module.
        /// </summary>
        public List<PcmData> PcmData
        {
            get => _pcmData.Value;
            set => _pcmData.Value = value;
        }
        private readonly ObservableProperty<List<PcmData>> _pcmData;
    }
}
