/*
 * Builds, updates and clears a chart model and mirrors its state onto a separate GUI chart taken
 * from the shared state object. The constructor creates the chart's observable properties and
 * links computed ones to their inputs and change handlers, which push values into global
 * variables, plots or drawings. BuildChart adds every series and plot to the GUI chart, settles
 * X-axis labelling and interactivity attributes, then has the period manager validate the period.
 * Update runs in two phases: plots, top panel, annotations and attribute properties queue requests
 * into one DataRequestGroup, one fetcher Execute fills it, and the same parties then process the
 * results in the same order. GetTemplate serializes the chart with the zoom plot removed for the
 * duration, and ClearChart tears down plots, series, data objects and GUI state.
 */
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.PriceChart;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Resources;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using GalaSoft.MvvmLight.Messaging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using LoggingConstants = BelreVo.Platform.Application.ICS.Model.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        /// <summary>
        /// Sets up every observable property the chart exposes. The host settings service is
        /// required: when it is missing, construction stops with InvalidOperationException before
        /// any host-derived property is created. The last step pushes the freshly generated chart
        /// channel id to the GUI chart.
        /// </summary>
        protected ICS_Chart(ICS_State state, DocumentInfo docInfo, IList<string> attrs, string label, PluginDispatcher dispatcher)
            : base(state)
        {
            DecimalPrecision = new Dictionary<string, int>();
            m_mAnnotations = new Dictionary<string, List<ICS_Annotation>>();
            _label = string.Empty;
            _deprecatedCompDictionaryDoNotUse = new Dictionary<string, ICS_CompSeries>();
            _name = CreateProperty<string>(NamePropertyName, docInfo.GuiFilePathInfo.Name);
            Label = label;
            this.ObjectAttributes = new AttributesManager(state, this, new AttributeDispatcher<ICS_Chart>(this, AttributeDispatchInfoRegistry.ChartRegistry));
            StylizeMe();
            _axisFactory = new Axis.AxisFactory();
            _periodManager = new Perquency.ChartPeriodManager(state.ServiceProvider, this);
            var hostSettingsService = state.ServiceProvider.GetService<IHostSettingsService>();
            if (hostSettingsService == null)
            {
                throw new InvalidOperationException("Host Settings Service required.");
            }
            _homeExchange = CreateProperty<string>(HomeExchangePropertyName, hostSettingsService.HomeExchange);
            _isTypeAheadPrimaryOnly = CreateProperty<bool>(TypeAheadPrimaryOnlyPropertyName, hostSettingsService.IsTypeAheadPrimaryOnly);
            _timeZone = CreateProperty<TimeZoneInfo>(TimeZonePropertyName, hostSettingsService.TimeZone);
            _seriesObjects = CreateCollection<ICS_Series>(SeriesObjectsPropertyName);

            var propertyLibrary = _state.GetPropertyLibrary();
            var seriesProperties = propertyLibrary.SeriesProperties;

            // Frequency, StartDate and EndDate are bound to the period manager rather than stored
            // here, so the period manager must exist before these lines run.
            this._frequency = BindProperty<FrequencySetting>(FrequencyPropertyName, this._periodManager, FrequencyPropertyName);
            this._frequency.ValueChanged += OnFrequencyChange;
            this._plots = CreateCollection<ICS_Plot>(PlotsPropertyName);
            // Recomputed whenever the Plots collection changes, because of the collection
            // dependency added below; it yields null when no ZoomPlot is present.
            this._zoomPlot = ComputeProperty(ZoomPlotPropertyName, () => this.Plots.OfType<ZoomPlot>().FirstOrDefault());
            this._zoomPlot.AddCollectionDependency(this, PlotsPropertyName);
            this._isZoomPlotSelector = plot => plot == this.ZoomPlot;
            this._fdsStatsSeriesPropertyInfo = CreateProperty<FdsStatsSeriesFdsChartPropertyInfo>(FDSStatsPropertyName, seriesProperties.FDSStatsSeriesPropertyInfo);
            _statsDisplayMode = CreateProperty<StatsDisplayType>(StatsDisplayModePropertyName, StatsDisplayType.None);
            _StartDate = base.BindProperty<ContextRelativeDate>(StartDatePropertyName, this._periodManager, StartDatePropertyName);
            _EndDate = base.BindProperty<ContextRelativeDate>(EndDatePropertyName, this._periodManager, EndDatePropertyName);
            this._calendar = this.CreateProperty<string>(CalendarPropertyName, "FIVEDAY");
            this._historicalModeCalendar = this.CreateProperty<string>(HistoricalCalendarPropertyName, "FIVEDAY");
            this._alternatingBackground = this.CreateProperty(AlternatingBackgroundPropertyName, new AlternatingBackgroundData(AlternatingBackgroundMode.None, default(Color)));
            _isPrePostTradingEnabled = this.CreateProperty(IsPrePostTradingEnabledPropertyName, false);
            _chartChannelId = CreateProperty<int>(ChartIdPropertyName, GenerateChartChannelId());
            _chartTypeBehavior = CreateProperty(ChartTypeBehaviorPropertyName, BelreVo.Platform.Application.ICS.General.ChartTypeBehavior.ChartTypeDefinition.Default.ChartTypeBehavior);
            _chartTypeBehaviorKey = CreateProperty(ChartTypeBehaviorKeyPropertyName, string.Empty);
            _doesUserWantTopPanelOpen = CreateProperty(DoesUserWantTopPanelOpenPropertyName, StateWrapper.DoesUserWantTopPanelOpen);
            _canOpenTopPanel = CreateProperty(CanTopPanelOpenPropertyName, false);
            // The top panel is enabled only when the user wants it open, it can open, and the
            // chart type has a top panel plugin. The dependencies below recompute it when any of
            // these three inputs change.
            _isTopPanelEnabled = ComputeProperty(TopPanelEnabledPropertyName, () => DoesUserWantTopPanelOpen && CanOpenTopPanel && ChartTypeBehavior.TopPanelPlugin != BelreVo.Platform.Application.ICS.General.TopPanelPlugins.None);
            _isTopPanelEnabled.AddDependency(this, DoesUserWantTopPanelOpenPropertyName);
            _isTopPanelEnabled.AddDependency(this, CanTopPanelOpenPropertyName);
            _isTopPanelEnabled.AddDependency(this, ChartTypeBehaviorPropertyName);
            _isTopPanelEnabled.ValueChanged += OnTopPanelEnabledPropertyChanged;
            // Comparison is supported only when the current frequency guarantees unique values,
            // and the dependency makes this re-evaluate on every frequency change.
            _supportsComparison = ComputeProperty(SupportsComparisonPropertyName, () => Frequency.GuaranteesUniqueValues());
            _supportsComparison.AddDependency(this, FrequencyPropertyName);
            _supportsComparison.ValueChanged += OnSupportsComparisonChanged;
            _fillEmptyBins = CreateProperty(FillEmptyBinsPropertyName, true);
            _defaultEnabledOptionalDataIds = CreateCollection<string>(DefaultEnabledDataIdsPropertyName, new string[] { });
            // The computed value is true when at least one series needs a ticker, and false when
            // the series collection is still null or empty. A change in it triggers a refresh of
            // the drawings.
            _canAcceptIdentifiers = ComputeProperty(CanAcceptIdentifersPropertyName, AnySeriesNeedsTicker);
            _canAcceptIdentifiers.ValueChanged += (_, __) => GetDrawingToolsManager().UpdateDrawings();
            _currency = CreateProperty(CurrencyPropertyName, ChartCurrencyResolver.CreateDefaultCurrency(_state.ServiceProvider.GetServiceOrThrow<General.FetcherCache.TickerMetadata.TickerMetadataCache>()));
            _currency.ValueChanged += OnCurrencyChanged;
            _isRightPanelPluginEnabled = CreateProperty(RightPanelPluginEnabledPropertyName, StateWrapper.DataViewOpen);
            _chartDocumentInfo = CreateProperty(ChartDocumentInfoPropertyName, docInfo);
            // Derived from ChartDocumentInfo, so the chart counts as empty whenever its document's
            // GUI file path is empty, and it follows any later document change.
            _isEmpty = TransformProperty<DocumentInfo, bool>(IsEmptyPropertyName, this, ChartDocumentInfoPropertyName, d => FilePathInfo.IsPathEmpty(d.GuiFilePathInfo));

            var chartDefaultStyles = _state.GetChartDefaultStyles();
            // Quick labels are on only when the default styles contain the key and its value
            // equals TRUE, ignoring case. A missing key or any other value leaves end-of-line
            // labels at None.
            var seriesQuickLabel = chartDefaultStyles.ContainsKey("SeriesQuickLabel")
                && chartDefaultStyles["SeriesQuickLabel"].Equals("TRUE", StringComparison.OrdinalIgnoreCase);

            _endOfLineLabelsMode = CreateProperty(EndOfLineLabelsModePropertyName, seriesQuickLabel ? EndOfLineLabelsType.Identifier : EndOfLineLabelsType.None);
            _endOfLineLabelsMode.ValueChanged += OnEndOfLineLabelsModeChange;

            _labelPos = CreateProperty(LabelPosPropertyName, LabelPosition.Right);
            _primaryYAxisPosition = CreateProperty(PrimaryYAxisPositionPropertyName, _state.Wrapper.PrimaryYAxisPosition);

            this.ChartDocumentInfo = docInfo;
            _icsDataObjects = new IcsDataList(this);
            _state = state;

            // The data view processor exists only when a plugin dispatcher is supplied, so code
            // that uses DataViewProcessor must allow for it being absent.
            if (dispatcher != null)
            {
                this.DataViewProcessor = new DataViewPluginProcessor(dispatcher, this, _state.Wrapper);
            }

            // A stats mode change first updates the FDS stats property info and then raises the
            // typed change notification with the old and new values.
            _statsDisplayMode.ValueChanged += (object sender, ValueChangedEventArgs<StatsDisplayType> args) =>
            {
                FDSStatsSeriesPropertyInfo.SetStatsDisplayMode(StatsDisplayMode);
                StatsDisplayTypeChanged(args.OldValue, args.NewValue);
            };
            _labelPos.ValueChanged += (object sender, ValueChangedEventArgs<LabelPosition> args) => LabelPositionChanged(args.OldValue, args.NewValue);
            SeriesCollectionUpdated += OnSeriesCollectionUpdated;

            UpdateFdschartChartChannelId();
        }

        /// <summary>
        /// Returns the current counter value and then increments it, so each call hands out the
        /// next id in sequence.
        /// </summary>
        private int GenerateChartChannelId()
        {
            return _chartChannelIdCounter++;
        }

        /// <summary>
        /// Gives the chart a fresh id locally only. The GUI chart does not see the new id until
        /// UpdateFdschartChartChannelId runs.
        /// </summary>
        private void UpdateChartChannelId()
        {
            ChartChannelId = GenerateChartChannelId();
        }

        public int ChartChannelId
        {
            get { return _chartChannelId.Value; }
            private set
            {
                _chartChannelId.Value = value;
            }
        }

        /// <summary>
        /// Sends the current channel id to the GUI chart as a single chart attribute with an empty
        /// object name, meaning it is set on the chart itself rather than on a named plot.
        /// </summary>
        private void UpdateFdschartChartChannelId()
        {
            var chartIdAttribute = new ChartAttribute {
                AttributeName = ChartIdPropertyName,
                AttributeValue = ChartChannelId.ToString(),
                ObjectName = "",
            };

            _state.GetChart().SetPropertiesToChart(new[] { chartIdAttribute });
        }

        private bool AnySeriesNeedsTicker()
        {
            return _seriesObjects != null && _seriesObjects.Any(series => series.NeedsTicker);
        }

        public ChartCurrencyResolver CurrencyResolver
        {
            get { return _currency.Value; }
            protected set { _currency.Value = value; }
        }

        /// <summary>
        /// Does nothing in this class. ResetCurrency and OnBritishCurrencyChange depend on
        /// overrides to actually apply a currency.
        /// </summary>
        public virtual void SetCurrency(CurrencyInfo currencyCode)
        {
            // This function is an "empty" implementation.
        }

        protected void ResetCurrency()
        {
            // Chart might have been opened outside of a market context, so we may not have a value set for Currency.
            // Reset the chart currency based on all applicable currency preferences.
            SetCurrency(this.CurrencyResolver.GetCurrencyInfo());
        }

        protected void OnCurrencyChanged(object sender, ValueChangedEventArgs<ChartCurrencyResolver> args)
        {
            // Set the currency variable, so that calls to set sPREFCUR will properly get
            // the currency value and not the default information.
            _state.SetGlobalVariable("varCCY", args.NewValue.SerializedCurrency);
        }

        /// <summary>
        /// The chart currency is re-resolved first, and only after that is each series notified.
        /// </summary>
        public void OnBritishCurrencyChange()
        {
            ResetCurrency();
            ForEachSeriesDo(series => series.OnBritishCurrencyChange());
        }

        /// <summary>
        /// The Calendar is a value that was introduced to related the CD and PH periodicities to the corresponding
        /// frequencies.
        /// The ChartPeriodicity class monitors the underlying frequency values and updates the Calendar property
        /// accordingly. This property is used when, letting the data fetcher know where to get the start and end dates.
        /// </summary>
        public string Calendar
        {
            get { return _calendar.Value; }
            internal set
            {
                // Null or empty input falls back to FIVEDAY. While the frequency is intraday, any
                // value other than LOCAL is silently ignored; for example, setting FIVEDAY on an
                // intraday chart leaves the calendar unchanged and nothing is pushed to the
                // fetcher or state.
                var newValue = string.IsNullOrEmpty(value) ? "FIVEDAY" : value;

                if (this.Frequency.Type == FrequencyType.Intraday && !newValue.Equals("LOCAL"))
                {
                    return;
                }

                _calendar.Value = newValue;
                // The data fetcher and the state both receive the calendar that was stored, so all
                // three stay in step.
                _state.DataFetcher.SetCalendar(_calendar.Value);
                _state.SetCalendar(_calendar.Value);

                // As LocalToday uses a date for the end date to calculate the range backwards this date needs to be requested on the "live" daily calendar.
                // CD and PD LocalToday requests calculate their start date using <lookback> * <freqency unit> from the end date and are set on FIVEDAY calendar.
                if (this.Frequency.Type == FrequencyType.Historical)
                {
                    this.HistoricalModeCalendar = _calendar.Value;
                }
            }
        }

        /// <summary>
        /// Raises the chart event.
        /// </summary>
        /// <param name="args">The <see cref="ICS_ChartEventArgs"/> instance containing the event data.</param>
        public void RaiseChartEvent(ICS_ChartEventArgs args)
        {
            // The delegate is copied to a local first, so a subscriber that unsubscribes between
            // the null check and the call cannot cause a null invocation.
            var handler = IcsChartEventRaised;
            if (handler != null)
            {
                handler(this, args);
            }
        }

        public string HomeExchange
        {
            get { return _homeExchange.Value; }
            set
            {
                // Null is rejected with an exception here, whereas TimeZone silently ignores null.
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

                _homeExchange.Value = value;
                // The new exchange is stored before plots are notified, so each plot reads the
                // updated value.
                OnHomeExchangeChanged();
            }
        }

        protected virtual void OnHomeExchangeChanged()
        {
            // Copies the chart's home exchange onto every plot. Subclasses may override this to do
            // more.
            Plots.ForEach(x => x.HomeExchange = HomeExchange);
        }

        public bool IsTypeAheadPrimaryOnly
        {
            get { return _isTypeAheadPrimaryOnly.Value; }
            set { _isTypeAheadPrimaryOnly.Value = value; }
        }

        public TimeZoneInfo TimeZone
        {
            get { return _timeZone.Value; }
            set
            {
                // A null time zone is ignored and the previous one is kept. Otherwise the base UTC
                // offset, formatted by TimeSpan.ToString, is turned into a global variable.
                if (value != null)
                {
                    _timeZone.Value = value;
                    OnTimeZoneChanged(_timeZone.Value.BaseUtcOffset.ToString());
                }
            }
        }

        /// <summary>
        /// Turns a TimeSpan string into a GMT label. For +05:30, "05:30:00" becomes "GMT+05:30".
        /// For -05:00, "-05:00:00" keeps six characters and becomes "GMT-05:00". A zero offset
        /// "00:00:00" becomes "GMT00:00" with no sign. Errors are logged and the global variable is
        /// left as it was.
        /// </summary>
        private void OnTimeZoneChanged(string offset)
        {
            string timeZone = null;
            try
            {
                if (offset[0] != '-')
                {
                    timeZone = offset == "00:00:00" ? "GMT" + offset.Remove(5) : "GMT+" + offset.Remove(5);
                }
                else
                {
                    timeZone = "GMT" + offset.Remove(6);
                }

                _state.SetGlobalVariable("varTMZ", timeZone);
            }
            catch (Exception ex)
            {
                Log.ErrorFormat("Caught exception when modifying the offset value {0} ", ex.Message);
            }
        }

        /// <summary>
        /// Only sets a flag. The drawings are refreshed, and the flag cleared, near the end of the
        /// next Update.
        /// </summary>
        public void QueueUpdateDrawings()
        {
            this._queueUpdateDrawings = true;
        }

        public override void RequestUpdate(bool b, DataRequestGroup fqlRequests)
        {
            // Not used. Cannot be pure though since both chart types must inherit from ICS_Object.
        }

        public override void ProcessUpdate(bool b, DataRequestGroup fqlRequests)
        {
            //Not used. Cannot be pure though since both chart types must inherit from ICS_Object.
        }

        public virtual IChartStateSnapshot GetChartStateSnapshot()
        {
            return null;
        }

        public virtual void InitializeNewChart()
        {
            // Do Nothing
        }

        /// <summary>
        /// Stops the period manager from defaulting child settings on frequency transitions while a
        /// template loads. EndLoadTemplate must be called afterwards to turn it back on.
        /// </summary>
        public virtual void BeginLoadTemplate()
        {
            _periodManager.EnableDefaultingChildrenOnFrquencyTransition = false;
        }

        public virtual void EndLoadTemplate()
        {
            _periodManager.EnableDefaultingChildrenOnFrquencyTransition = true;
        }

        protected void ThrowOnInvalidVersions(VersionInfo version)
        {
            // Only major version 5 is rejected here; every other major version passes.
            if (version.Major == 5) //if we're given a 5.x template we should NEVER be loading this.
            {
                throw new FormatException("Chart has invalid major version of " + version.Major);
            }
        }

        /// <summary>
        /// Gets the chart template.
        /// </summary>
        /// <param name="wantValidAG">if set to <c>true</c> [want valid ag].</param>
        /// <param name="chartingFeatureCollection">The charting feature collection.</param>
        /// <returns></returns>
        public string GetTemplate(bool wantValidAG, ChartingFeatureCollection chartingFeatureCollection)
        {
            if (wantValidAG) //if we want an active graph template
            {
                // An active graph template is never produced here; asking for one always throws.
                throw new InvalidOperationException("Active graph only work with version 4 templates not version: " + 6);
            }

            string template;

            // The wrapper assigns a new channel id on entry and pushes it to the GUI chart on
            // dispose, so the id is published even if serialization throws.
            using (FdsChartChannelIdCriticalSectionWrapper())
            {
                // Feature serialization runs while the zoom plot still exists. The same collection
                // is later given to the deserialization helper to put the plot back.
                ZoomPlotChartingFeature.SerializeZoomPlotFeature(chartingFeatureCollection, this);

                // The zoom plot is deleted so that GetTemplateImpl serializes the chart without
                // it, and it is restored only if it was there before.
                var wasZoomPlotEnabled = this.ZoomPlotEnabled;
                if (wasZoomPlotEnabled)
                {
                    DeletePlot(ZoomPlot.Name);
                }

                template = GetTemplateImpl(wantValidAG, chartingFeatureCollection);

                if (wasZoomPlotEnabled)
                {
                    ZoomPlotChartingFeature.ZoomPlotChartingFeatureDeserializationHelper(chartingFeatureCollection, this);
                }
            }

            return template;
        }

        /// <summary>
        /// Creating the wrapper calls UpdateChartChannelId at once, and disposing it calls
        /// UpdateFdschartChartChannelId.
        /// </summary>
        private RAIIWrapper FdsChartChannelIdCriticalSectionWrapper()
        {
            return new RAIIWrapper(
                onConstruction: UpdateChartChannelId,
                onDispose: UpdateFdschartChartChannelId);
        }

        internal void BuildChart()
        {
            BuildChart(true);
        }

        internal void BuildChart(bool callRefresh)
        {
            // Set the INDEX_DATE na adjusted in varmap if INDEX_DATE has been created.
            var indexDate = _state.GetVariable(VarManager.VarINDEX_DATE);
            // The adjusted index date is set before any series is added, so series added below can
            // rely on it.
            _state.SetNaAdjustedIndexDate(indexDate);

            foreach (var series in SeriesObjects)
            {
                //if drawn series, get the drawn series parent
                var drawnSeries = series as SeriesDrawingSeries;

                // A drawn series is linked to its parent, found by the series named in its drawing
                // data, before it adds itself to the chart.
                if (drawnSeries != null)
                {
                    drawnSeries.ParentSeries = this.GetSeries(drawnSeries.GetSeriesDrawingData().Series);
                }

                series.AddMyselfToChart();
            }

            // The count is read once, so the loop covers only the plots present when it starts.
            int count = this.Plots.Count;
            for (int i = 0; i < count; ++i)
            {
                var plot = this.Plots[i];

                plot.AddMyselfToChart();

                //Series name outlier handling. Only applies to volume plots.
                if (plot is ICS_VolumePlot)
                {
                    (plot as ICS_VolumePlot).HandleOutliers();
                }

                // Once the flag is set, later plots are no longer checked. It is set when a plot
                // other than the last shows X labels, or when the last plot hides them. With two
                // plots where plot 0 has XLabel false and plot 1 has none, neither condition holds
                // and the flag stays false.
                if (!m_bOverriddenlXLabel)
                {
                    // Starts as true, so a plot with no XLabel attribute, or one whose value fails
                    // to parse, counts as showing labels.
                    bool showLabelsType = true;
                    string showLabels;
                    if (plot.ObjectAttributes.TryGetAttributeValue("XLabel", out showLabels, false, true, true))
                    {
                        FdsChartUtilities.TryParseTemplateBool(showLabels, ref showLabelsType);
                    }

                    if ((showLabelsType && i != count - 1)
                        || (!showLabelsType && i == count - 1))
                    {
                        m_bOverriddenlXLabel = true;
                    }
                }
            }

            this.AdjustXAxisLabel();
            this.AdjustZoomPlot();

            // Starts as true, which is the value used if the state lookup leaves it unchanged.
            // Snapping on also sets a threshold of 10; snapping off leaves the threshold alone.
            var enableSeriesSnappingType = true;
            _state.StateImpl.TryGetBool(StateConstants.SnapDrawingToolsToSeries, ref enableSeriesSnappingType);
            if (enableSeriesSnappingType)
            {
                ObjectAttributes.ChangeUserAttribute(AttributeID.SnapMouseToSeries, "true");
                ObjectAttributes.ChangeUserAttribute(AttributeID.SnappingThreshhold, "10");
            }
            else
            {
                ObjectAttributes.ChangeUserAttribute(AttributeID.SnapMouseToSeries, "false");
            }

            // Required to enable editing drawings
            ObjectAttributes.ChangeUserAttribute(AttributeID.InteractivityWithoutEditor, "true");
            // These interactivity values are passed through to the GUI chart as strings.
            ObjectAttributes.ChangeUserAttribute(AttributeID.InteractivitySelectableMask, "5");
            ObjectAttributes.ChangeUserAttribute(AttributeID.ResizeEnabled, "1");
            ObjectAttributes.ChangeUserAttribute(AttributeID.InteractivityMode, "9");
            ObjectAttributes.ChangeUserAttribute(AttributeID.FireRightButtonDownBeforeMenu, "true");
            ObjectAttributes.ChangeUserAttribute(AttributeID.PropertyCoerceFailure, "true");

            var guiChart = _state.GetChart();
            // All user attributes collected above reach the GUI chart in this single call, so
            // attribute changes made after it are not sent by BuildChart.
            guiChart.SetAttributes("", SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetUserAttributes());

            m_bChartIsBuilt = true;
            // Period Manager always knows best what the size of kernel should be.
            // The period manager is also responsible for chart initialization
            // so it also has to check whether the state is valid.
            _periodManager.ValidatePeriod();

            // Crosshair naming and the tooltip update run after period validation, so they see the
            // settled chart.
            this.DoCrosshairSnapSeriesNaming();
            _state.GetStyleset().UpdateCrosshairsTooltip();

            // BuildChart() always asks for a refresh; callers pass false to build without raising
            // the refresh event.
            if (callRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        public override void Update(DataRequestGroup fqlRequests)
        {
            // Fetch-driven updates skip header updates, while the parameterless overload below
            // asks for them. Both force a refresh.
            this.Update(fqlRequests, false, true);
        }

        public void Update()
        {
            this.Update(null, true, true);
        }

        protected virtual void UpdateStarted(DataRequestGroup fqlRequests)
        {
            // Do nothing
        }

        protected virtual void UpdateFinished(DataRequestGroup fqlRequests)
        {
            // The base implementation only checks for missing intraday data. Overrides that
            // replace it without calling the base lose that check.
            this.CheckForTimeAndSalesData(fqlRequests);
        }

        public void Update(DataRequestGroup fqlRequests, bool updateHeaders, bool forceRefresh)
        {
            var loggingService = this.State.ServiceProvider.GetServiceOrThrow<ILoggingService>();
            // Starts as null, but the lambda reads it only when it runs, and by then it is
            // assigned just before TimeAction invokes the update.
            ILogInfoManager logMan = null;
            var update = new Action(() =>
            {
                // A null request group is replaced with a new one, so everything below can add
                // requests to it.
                if (fqlRequests == null)
                {
                    fqlRequests = new DataRequestGroup();
                }

                this.UpdateStarted(fqlRequests);
                RaiseChartEvent(new ChartUpdateBeginEventArgs());
                // Stays true only when every non-null plot uses Iter or Auto data mode; with no
                // plots it remains true.
                var onlyRealTimeData = true;

                foreach (var plot in this.Plots)
                {
                    if (plot != null)
                    {
                        if (plot.EffectiveDataMode != DataMode.Iter && plot.EffectiveDataMode != DataMode.Auto)
                        {
                            onlyRealTimeData = false;
                        }

                        plot.RequestUpdate(true, fqlRequests);
                        // Each plot's user attributes are pushed to its named GUI object right
                        // after it queues its requests.
                        _state.GetChart().SetAttributes(plot.Name, SetFlags.SET_NO_FLAGS, plot.ObjectAttributes.GetUserAttributes());
                    }
                }

                this.TopPanelPlugin.RequestUpdate(fqlRequests);

                this.RequestAnnotationUpdate(fqlRequests, true);
                this.RequestAttributePropertyUpdate(fqlRequests, false);

                var priceChartIDMan = this.IDManager as PriceChartIdentifierManager;
                // The tickers' local date policy is used only for a price chart that has no
                // comparison tickers and only real-time data; every other case turns it off
                // explicitly.
                if (priceChartIDMan != null &&
                        !priceChartIDMan.ContainsComparisonTickers() &&
                        onlyRealTimeData)
                {
                    fqlRequests.FqlGroup.UseTickersLocalDatePolicy = true;
                }
                else
                {
                    fqlRequests.FqlGroup.UseTickersLocalDatePolicy = false;
                }

                logMan.TimeAction(LoggingConstants.ChartUpdateFqlFetch, () =>
                {
                    // This one Execute serves every request queued above, so all request calls
                    // must come before it and all process calls after it.
                    this._state.DataFetcher.Execute(fqlRequests);
                });

                // Results are processed in the order requests were made: plots, top panel,
                // annotations, then attribute properties.
                foreach (var plot in this.Plots)
                {
                    if (plot != null)
                    {
                        plot.ProcessUpdate(true, fqlRequests);
                    }
                }

                this.TopPanelPlugin.ProcessUpdate(fqlRequests);

                this.ProcessAnnotationUpdate(fqlRequests);
                this.ProcessAttributePropertyUpdate(fqlRequests, false);

                //After update all
                if (_queueUpdateDrawings)
                {
                    GetDrawingToolsManager().UpdateDrawings();
                    _queueUpdateDrawings = false;
                }

                // Runs after processing so the top-panel check sees the freshly fetched data.
                this.SetCanOpenTopPanel();

                RaiseChartEvent(new ChartUpdateFinshEventArgs());

                this.UpdateFinished(fqlRequests);

                if (forceRefresh)
                {
                    RaiseChartEvent(new RefreshALVATECChart());
                }
            });
            logMan = loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
            logMan.TimeAction(LoggingConstants.ChartUpdate, update);
        }

        private void CheckForTimeAndSalesData(DataRequestGroup fqlRequests)
        {
            // If an intraday request was made but no response was received, display an error to user.
            if (fqlRequests.IntradayGroup.Requests.Any())
            {
                var gotFqlResponse = fqlRequests.FqlGroup.Requests.Any(req => req.Value.Response.Count() > 1);
                var gotIntradayResponse = fqlRequests.IntradayGroup.HasResultData();
                if (gotFqlResponse && !gotIntradayResponse)
                {
                    if (!String.IsNullOrEmpty(this.PrimaryTicker))
                    {
                        _state.ServiceProvider.GetServiceOrThrow<IMessenger>().Send(
                            new DataErrorMessage(ModelStrings.NoIntradayDataReceivedMessage, ModelStrings.NoIntradayDataReceivedMessageDetails));
                    }
                }
            }
        }

        /// <summary>
        /// A lighter cycle that requests, fetches and processes only attribute properties, then
        /// refreshes. Plots and annotations are not touched.
        /// </summary>
        internal void UpdatePropertiesOnly()
        {
            var fqlRequests = new DataRequestGroup();

            this.RequestAttributePropertyUpdate(fqlRequests, true);
            this._state.DataFetcher.Execute(fqlRequests);
            this.ProcessAttributePropertyUpdate(fqlRequests, true);
            RaiseChartEvent(new RefreshALVATECChart());
        }

        public virtual void ClearChart()
        {
            _deprecatedCompDictionaryDoNotUse.Clear();

            this._state.GetPropertyLibrary().RemoveAllProperties();

            // Plots are obliterated first, then the plot collection is emptied, and series are
            // reset to an empty sequence.
            ObliterateAllPlots();
            ClearChartVariables();
            _plots.Clear();
            _seriesObjects.Reset(Enumerable.Empty<ICS_Series>());
            // Each data object is disposed before the list is cleared, so none is dropped without
            // being disposed.
            foreach (var data in _icsDataObjects)
            {
                data.Dispose();
            }
            _icsDataObjects.Clear();
            m_mAnnotations.Clear();
            _state.GetChart().ClearAll();
            this.ObjectAttributes.ClearUserAttributes();
            this._state.GetStyleset().UpdateCrosshairsTooltip();
            // Marks the chart as unbuilt, so BuildChart has to run again before the chart counts
            // as built.
            m_bChartIsBuilt = false;
            _state.GetChart().ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "ResetAttrAuto", "");

            // Raised last, so listeners see the chart already empty.
            RaiseSeriesCollectionUpdated();
        }
    }
}
