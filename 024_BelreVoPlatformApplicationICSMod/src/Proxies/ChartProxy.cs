/*
 * Wraps a single chart model object and exposes its state to the UI as bound, transformed and
 * observable properties, while every change is sent to the model thread through the coordinator.
 * Reads come from cached property values on the calling thread. Writes are lambdas scheduled on
 * the model thread: some go through helpers that also mark the chart dirty, some go through
 * helpers that leave it clean, and long actions run as named operations. Date and frequency
 * changes schedule a chart update through a shared counter, so a burst of changes ends in a single
 * update. Economic series resampling sends the adapters' series formulas to a remote service,
 * writes the returned formulas back and reprocesses each plot's adapter.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Abstract base proxy over an ICS_Chart. Derived classes supply the identifier state and reuse
    /// the protected dirty-marking helpers at the bottom of the class. Each setter checks its
    /// capability contract, if it has one, on the calling thread before it schedules any model
    /// work.
    /// </summary>
    public abstract class ChartProxy : ModelProxy
    {
        /// <summary>
        /// These names are the keys passed to the property registration calls in the constructor,
        /// and they are the names change notifications are raised under.
        /// </summary>
        public static readonly string PlotProxiesPropertyName = "PlotProxies";
        public static readonly string ChartTypePropertyName = "ChartType";
        public static readonly string FdsStatsProxyPropertyName = "FdsStatsProxy";
        public static readonly string CorrelationProxyPropertyName = "CorrelationProxy";
        public static readonly string DrawingToolManagerPropertyName = "DrawingToolManager";
        public static readonly string SeriesObjectsPropertyName = "SeriesObjects";
        public static readonly string IsEmptyPropertyName = "IsEmpty";
        public static readonly string CanOpenTopPanelPropertyName = "CanOpenTopPanel";
        public static readonly string PrimaryYAxisPositionPropertyName = "PrimaryYAxisPosition";
        public static readonly string ChartTypeBehaviorKeyPropertyName = "ChartTypeBehaviorKey";
        /// <summary>
        /// Names the transformed property whose value is true exactly when the chart's ZoomPlot is
        /// non-null.
        /// </summary>
        public const string ZoomPlotEnabledPropertyName = "ZoomPlotEnabled";

        /// <summary>
        /// The wrapped model. Every setter lambda in this class touches it on the model thread, but
        /// a few members (DocumentInfo, GetChartDecimalPrecision and the logging checks) read it
        /// directly on the calling thread.
        /// </summary>
        private readonly ICS_Chart _chart;
        /// <summary>
        /// Mirrors the chart's "Plots" collection. Each ICS_Plot is turned into a PlotProxy by the
        /// factory passed to the constructor.
        /// </summary>
        private readonly TransformedCollectionProperty<ICS_Plot, PlotProxy> _plotProxies;
        /// <summary>
        /// Mirrors the chart's series collection as SeriesProxy objects. Its CollectionChanged
        /// event drives the hookup of frequency listeners used for resampling.
        /// </summary>
        private readonly TransformedCollectionProperty<ICS_Series, SeriesProxy> _seriesObjects;
        /// <summary>
        /// Wraps the chart's statistics property info in its own proxy type.
        /// </summary>
        private readonly TransformedProperty<FdsStatsSeriesFdsChartPropertyInfo, FDSStatsSeriesPropertyInfoProxy> _fdsStatsProxy;
        private readonly BoundProperty<string> _chartTypeBehaviorKey;
        private readonly BoundProperty<bool> _isTopPanelEnabled;
        private readonly BoundProperty<AlternatingBackgroundData> _alternatingBackground;
        private readonly BoundProperty<bool> _canAcceptIdentifiers;
        private readonly BoundProperty<ChartBehavior> _chartTypeOptions;
        private readonly BoundProperty<bool> _canOpenTopPanel;
        /// <summary>
        /// Start date, end date and frequency are the only three properties whose ValueChanged
        /// events schedule a chart update, and only after initialization has finished.
        /// </summary>
        private readonly BoundProperty<ContextRelativeDate> _startDate;
        private readonly ObservableProperty<ChartType> _chartType;
        private readonly BoundProperty<ContextRelativeDate> _endDate;
        /// <summary>
        /// Protected so derived proxies can read it. It and _isIDLocked are bound to the chart's
        /// IDManager, not to the chart itself.
        /// </summary>
        protected readonly BoundProperty<bool> _isGraphAllMode;
        private readonly BoundProperty<bool> _isIDLocked;
        private readonly BoundProperty<bool> _isPrePostTradingEnabled;
        private readonly BoundProperty<string> _calendar;
        private readonly BoundProperty<string> _historicalCalendar;
        private readonly BoundProperty<FrequencySetting> _frequency;
        private readonly BoundProperty<bool> _isRightPanelPluginEnabled;
        private readonly BoundProperty<bool> _supportsComparison;
        private readonly ObservableProperty<DrawingToolManagerProxy> _drawingToolManager;
        private readonly BoundProperty<DocumentInfo> _documentInfo;
        private readonly BoundProperty<bool> _isEmpty;
        /// <summary>
        /// Holds the raw bound collection. The public getter hands out a copy, never this instance.
        /// </summary>
        private readonly BoundCollectionProperty<string> _defaultEnabledDataIds;

        private readonly BoundProperty<bool> _fillEmptyBins;
        private readonly BoundProperty<YAxisPosition> _primaryYAxisPosition;
        private readonly BoundProperty<EndOfLineLabelsType> _endOfLineLabelsMode;
        private readonly BoundProperty<StatsDisplayType> _statsDisplayMode;
        private readonly BoundProperty<LabelPosition> _labelPos;
        private readonly BoundProperty<int> _chartChannelId;
        private readonly BoundProperty<bool> _doesUserWantTopPanelOpen;
        private readonly BoundProperty<string> _homeExchange;
        private readonly BoundProperty<bool> _isTypeAheadPrimaryOnly;
        /// <summary>
        /// Turns the chart's ZoomPlot object into a flag: null becomes false and anything else
        /// becomes true.
        /// </summary>
        private readonly TransformedProperty<ZoomPlot, bool> _zoomPlotEnabled;
        /// <summary>
        /// Used to track any update action on the Chart Model Thread, which can be used to cancel the 
        /// task before it starts pulling data.
        /// </summary>
        /// <remarks>Needs to be 'volatile' as it is accessed from both the Model Thread and the UI Thread.</remarks>
        private volatile int _updateAsyncCounter;

        /// <summary>
        /// Gets the IDs state
        /// </summary>
        public abstract IdentifiersState PrimaryIdentifiersState
        { get;}

        /// <summary>
        /// Gets the collection of PlotProxies that belongs to this chart.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<PlotProxy> PlotProxies
        {
            // Returns the cached proxy collection with no hop to the model thread, so it reflects
            // the last change that was propagated.
            get { return _plotProxies.Value; }
        }

        /// <summary>
        /// Gets the collection of SeriesProxies that belongs to this chart.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<SeriesProxy> SeriesObjects
        {
            // GetSeries, the resampling methods and the frequency listener wiring all enumerate
            // this collection.
            get { return _seriesObjects.Value; }
        }

        /// <summary>
        /// Boolean representing if the series currently being Batch Updated frequencies in a model.
        /// </summary>
        public bool IsBatchUpdatingSeriesFrequencies { get; set; }

        /// <summary>
        /// Gets the model proxy of DerivedSeriesFormulas composite.
        /// </summary>
        public FDSStatsSeriesPropertyInfoProxy FdsStatsProxy
        {
            // Cached proxy of the chart's statistics property info. It is refreshed by the
            // transformed property, not by this getter.
            get { return _fdsStatsProxy.Value; }
        }

        /// <summary>
        /// Given a proposed new property addition, this method asynchronously
        /// performs validation/fixup logic for the potential new property.  The
        /// returned valid-formula-string can be immediately used to add a new and
        /// valid property.
        /// </summary>
        public Task<string> ResolveNewPropertyAsync(string name, string formula,
            FdsChartPropertyIdType idTypeString, string id)
        {
            // Validation runs on the model thread and does not mark the chart dirty, because only
            // a formula string comes back and the chart's state does not change. The caller adds
            // the property in a later step.
            return NonChartDirtyActionOnModelThread(() =>
                _chart.ResolveNewProperty(name, formula, idTypeString, id));
        }

        /// <summary>
        /// Gets the template for text view as a string.
        /// </summary>
        [Obsolete]
        public Task<string> GetTemplateAsync(bool wantActiveGraph)
        {
            // Do no return NonChartDirtyActionOnModelThread because that will cause the asynchronous serialization of 
            // the identifier state to dirty the chart (an interesting side effect from caching).
            return Coordinator.ScheduleOnModel(
                () =>
                    _chart.GetTemplate(wantActiveGraph, ChartingFeatureCollection.Empty),
                TaskCreationOptions.None); 
        }

        /// <summary>
        /// Sets the IDs state
        /// </summary>
        public Task SetPrimaryIdentifiersStateAsync(IdentifiersState newstate)
        {
            // Changing identifiers does not mark the chart dirty through this helper. The chart
            // method does the actual state change.
            return NonChartDirtyActionOnModelThread(() =>
            {
                // The second argument makes the chart resolve dynamic identifiers as part of the
                // change.
                _chart.SetPrimaryIdentifiersState(newstate, true /* must resolve dynamic IDs, if those are to work correctly ... */);
            });
        }

        /// <summary>
        /// Read-only. The key is changed through SetChartTypeBehaviorKeyAsync.
        /// </summary>
        public string ChartTypeBehaviorKey{ get { return _chartTypeBehaviorKey.Value; } }

        public bool TopPanelEnabled { get { return _isTopPanelEnabled.Value; } }

        /// <summary>
        /// Setting the off mode here causes all settings to be removed from the model.
        /// Does not apply to price charts since they have a chart state graph setting not
        /// governed by mimium range.
        /// </summary>
        public AlternatingBackgroundData AlternatingBackground { get { return _alternatingBackground.Value; } }
        /// <summary>
        /// Logs usage on the calling thread only when the mode or the custom color differs from the
        /// chart's current value. The assignment is always scheduled and marks the chart dirty,
        /// even when nothing changed.
        /// </summary>
        public Task SetAlternatingBackgroundAsync(AlternatingBackgroundData value)
        {
            // The null-conditional chains mean that a null chart or null background compares as
            // null. A non-null value against a null current background therefore counts as a
            // change.
            if (value?.Mode != _chart?.AlternatingBackground?.Mode ||
                value?.CustomColor != _chart?.AlternatingBackground?.CustomColor)
            {
                // The logging call receives a factory lambda, so the anonymous payload object is
                // only built when the logger evaluates it.
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartAlternatingBackground", () =>
                    new
                    {
                        chartGuid         = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey  = _chart.ChartTypeBehaviorKey,
                        alternatingBckMode   = value.Mode.GetAttribute<DisplayDescriptionAttribute>().Description,
                        alternatingBckColor   = value.CustomColor
                    }
                );
            }

            // Assigning the background on the model thread is the step that changes the model. The
            // dirty flag is set through the shared helper.
            return ChartDirtyActionOnModelThread(() =>
                _chart.AlternatingBackground = value);
        }

        /// <summary>
        /// Gets a bool indicating whether the chart can be used as a lead chart.
        /// </summary>
        public bool CanAcceptIdentifiers
        {
            // Bound to the chart's CanAcceptIdentifiers value. It is read-only from this proxy.
            get { return _canAcceptIdentifiers.Value; }
        }

        /// <summary>
        /// Gets chart behavior.  Used
        /// to control availability of features in chart.
        /// </summary>
        public ChartBehavior ChartTypeBehavior { get { return _chartTypeOptions.Value; } }

        /// <summary>
        /// Sets the chart type options.
        /// </summary>
        /// <param name="chartTypeBehavior">The new chart type options.</param>
        public Task SetChartTypeOptionsAsync(ChartBehavior chartTypeBehavior)
        {
            // Replaces the behavior object on the chart without marking the chart dirty.
            return NonChartDirtyActionOnModelThread(() => _chart.ChartTypeBehavior = chartTypeBehavior);
        }

        /// <summary>
        /// Builds a new plot default that keeps the chart's existing series default, or
        /// SeriesDefinition.Pure when the chart has no plot default. It then stores the result both
        /// on the chart and in the definition collection under the key.
        /// </summary>
        public Task UpdatePlotChartTypeOptionsDefaultsAsync(ChartTypeDefinitionCollection chartTypeDefCollection,
            string key, PlotBehavior plotBehavior)
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                // Starts from the pure series definition. It is overwritten below only when a plot
                // default exists.
                var plotDef = SeriesDefinition.Pure;
                if (_chart.PlotDefinitionDefault != null)
                {
                    plotDef = _chart.PlotDefinitionDefault.SeriesDefinitionDefault;
                }
                // The new definition takes the given plot behavior and an empty series list, so
                // any series entries in the old plot default are dropped.
                var newPlotDefDef = new PlotDefinition(plotBehavior, new List<SeriesDefinition>(), plotDef);
                _chart.PlotDefinitionDefault = newPlotDefDef;
                // The collection update runs on the model thread in the same lambda, so the chart
                // and the collection are changed together.
                chartTypeDefCollection.UpdatePlotChartTypeOptionsDefault(key, newPlotDefDef);
            });
        }

        /// <summary>Updates the series change options defaults.</summary>
        /// <param name="chartTypeDefCollection">The chart type def collection.</param>
        /// <param name="key">Now a days this is the parent behavior key. Then this may be the plot type.</param>
        /// <param name="seriesBehavior">The series change options.</param>
        public Task UpdateSeriesChartTypeOptionsDefaultsAsync(ChartTypeDefinitionCollection chartTypeDefCollection,
            string key, SeriesBehavior seriesBehavior)
        {
            // The series counterpart of the method above. It keeps every other field of the
            // current plot default and replaces only its series default.
            return NonChartDirtyActionOnModelThread(() =>
            {
                // When the chart has no plot default, PlotDefinition.Pure is the base that With
                // copies from.
                var pd = _chart.PlotDefinitionDefault ?? PlotDefinition.Pure;
                // The new series definition carries the given behavior and an empty list of series
                // behaviors.
                pd = 
                    pd.With(seriesDefinitionDefault: 
                            new SeriesDefinition(seriesBehavior, new List<SeriesBehavior>())
                            );
                _chart.PlotDefinitionDefault = pd;
                // The same definition object is written to the chart and to the collection.
                chartTypeDefCollection.UpdatePlotChartTypeOptionsDefault(key, pd);
            });
        }

        public Task SetChartTypeBehaviorKeyAsync(string behaviorKey)
        {
            // Changes the behavior key through the chart's own change method and does not mark the
            // chart dirty.
            return NonChartDirtyActionOnModelThread(() => _chart.ChangeChartTypeBehavior(behaviorKey));
        }

        public bool CanOpenTopPanel
        {
            get
            {
                // The model property it is bound to is named "CanTopPanelOpen" (see constructor).
                return _canOpenTopPanel.Value;
            }
        }

        public ContextRelativeDate StartDate
        {
            get { return _startDate.Value; }
        }

        public ChartType ChartType
        {
            get
            {
                // _chartType is created once in the constructor from GetChartType(). No binding to
                // a chart property is set up for it here.
                return _chartType.Value;
            }
        }

        /// <summary>
        /// Usage is logged only when the panel is being opened. Closing is not logged.
        /// </summary>
        public Task SetDoesUserWantTopPanelOpenAsync(bool wantsOpen)
        {
            if (wantsOpen)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartTopPanelEnabled", () =>
                    new
                    {
                        chartGuid = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey
                    }
                );
            }

            // The user's panel preference is stored without marking the chart dirty.
            return NonChartDirtyActionOnModelThread(() =>
                _chart.DoesUserWantTopPanelOpen = wantsOpen);
        }

        public ContextRelativeDate EndDate
        {
            get { return _endDate.Value; }
        }

        public Task<ExcelConnectData> GetExcelConnectDataAsync()
        {
            // The capability check runs on the calling thread before anything is scheduled.
            ChartTypeContract.Requires(!ChartTypeBehavior.DisableExcelConnect);
            return NonChartDirtyActionOnModelThread(() => _chart.GetExcelConnectData());
        }

        /// <summary>
        /// Read through the bound value on the calling thread.
        /// </summary>
        public bool IsGraphAllMode { get { return _isGraphAllMode.Value; } } // NOTE: This is a field on model IDSettingsManager.
        /// <summary>
        /// Requires the behavior to allow toggling. The change is logged only when it differs from
        /// the model's current value.
        /// </summary>
        public Task SetIsGraphAllModeAsync(bool isSyncMode)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanToggleGraphAllMode);
            if (isSyncMode != _chart.GetIsGraphAllMode())
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartGraphAllEnabled", () =>
                    new
                    {
                        chartGuid = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey,
                        isGraphAllMode = isSyncMode
                    }
                );
            }

            // Runs as a state-volatile operation rather than a plain model-thread action. The text
            // describes the direction of the change, for example "Enabling Graph All Identifiers"
            // when isSyncMode is true.
            return ChartDirtyActionOnOperation(
                () => _chart.SetIsGraphAllMode(isSyncMode),
                OperationBehavior.StateVolatile,
                isSyncMode ? "Enabling Graph All Identifiers" : "Disabling Graph All Identifiers");
        }

        public bool IsIDLocked { get { return _isIDLocked.Value; } }
        /// <summary>
        /// The comparison for logging reads the chart's identifier-lock state directly on the
        /// calling thread.
        /// </summary>
        public Task SetIsIDLockedAsync(bool isIDLocked)
        {
            if (isIDLocked != _chart.GetIsIdentifierLocked())
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartIdentifierLocked", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey,
                        isIdLocked       = isIDLocked
                    }
                );
            }
            
            // The lock change always marks the chart dirty, whether or not it differed.
            return ChartDirtyActionOnModelThread(() =>
                _chart.SetIsIdentifierLocked(isIDLocked));
        }

        public bool IsPrePostTradingEnabled { get { return _isPrePostTradingEnabled.Value; } }
        /// <summary>
        /// Logs only on a real change. The scheduled assignment always marks the chart dirty.
        /// </summary>
        public Task SetIsPrePostTradingEnabledAsync(bool isPrePostTradingEnabled)
        {
            if (isPrePostTradingEnabled != _chart.IsPrePostTradingEnabled)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartIsPrePostTradingEnabled", () =>
                    new
                    {
                        chartGuid               = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey        = _chart.ChartTypeBehaviorKey,
                        isPrePostTradingEnabled = isPrePostTradingEnabled
                    }
                );
            }

            return ChartDirtyActionOnModelThread(() =>
                _chart.IsPrePostTradingEnabled = isPrePostTradingEnabled);
        }

        /// <summary>
        /// Sets both the period name and the start date taken from the period's table entry.
        /// SetChartPeriodNameAsync sets only the name.
        /// </summary>
        public Task SetPeriodAsync(Period period)
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                _chart.SetPeriodName(period);
                // The start date comes from the global period table entry for this period. The
                // second constructor argument is null. The date then passes through the same
                // start-date steps as every other start-date change.
                SetChartStartDate(new ContextRelativeDate(Globals.PeriodDataDictionary[period].StartDate, null));
            });
        }

        /// <summary>
        /// Runs as a long-running named operation and does not mark the chart dirty. The resampling
        /// methods call it once per plot.
        /// </summary>
        public Task ProcessAdapterAsync(string parent, ICS_Adapter adapter)
        {
            return Coordinator.ScheduleOperation(
                () => _chart.ProcessAdapter(parent, adapter),
                OperationBehavior.LongRunning,
                "Processing Adapter");
        }

        /// <summary>
        /// Fetches the adapter on the model thread, then posts the continuation to the UI thread.
        /// The task returned by ScheduleOnUI is discarded, so the returned task does not wait for
        /// the continuation to finish.
        /// </summary>
        public Task RequestAdapterAsync(string plot, string ticker, Action<ICS_Adapter> UIContinuation)
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                var adapter = _chart.GetAdapter(plot, ticker);
                Coordinator.ScheduleOnUI(() => UIContinuation(adapter), TaskCreationOptions.None);
            });
        }

        /// <summary>
        /// Creates the chart's dictionary on first use, on the calling thread. The caller gets the
        /// chart's own instance, so edits to it change the model directly.
        /// </summary>
        public IDictionary<string, int> GetChartDecimalPrecision()
        {
            if (_chart.DecimalPrecision == null)
            {
                _chart.DecimalPrecision = new Dictionary<string, int>();
            }

            return _chart.DecimalPrecision;
        }

        /// <summary>
        /// The order matters: the start date is set first, then the chart re-checks its index for
        /// the new period, then the cumulative-return anchor drawing tool is switched off.
        /// </summary>
        private void SetChartStartDate(ContextRelativeDate startDate)
        {
            _chart.SetStartDate(startDate);
            _chart.CheckAndChangeIndexOnPeriodChange();
            _chart.GetDrawingToolsManager().DeactivateDrawingTool(DrawingTools.CumulativeReturnAnchor);
        }

        /// <summary>
        /// Detaches the date and frequency update handlers while setting both ends, then asks for
        /// one update explicitly. The end date is set before the start date here, which is the
        /// reverse of SetDateRange.
        /// </summary>
        private void SetPeriod(ContextRelativeDate startDate, ContextRelativeDate endDate)
        {
            using (SuppressUpdateOnChangeEvents())
            {
                _chart.SetEndDate(endDate);
                SetChartStartDate(startDate);

                // Called inside the using block, so it runs before the handlers are reattached.
                UpdateAsync();
            }
        }

        /// <summary>
        /// Same pattern as SetPeriod, but the start date is set first and the frequency is also
        /// set. A single UpdateAsync covers all three changes.
        /// </summary>
        private void SetDateRange(ContextRelativeDate startDate, ContextRelativeDate endDate, FrequencySetting freq)
        {
            using (SuppressUpdateOnChangeEvents())
            {
                SetChartStartDate(startDate);
                _chart.SetEndDate(endDate);
                // Setting the frequency directly on the chart skips the logging done by
                // SetFrequencyAsync.
                _chart.Frequency = freq;

                UpdateAsync();
            }
        }

        /// <summary>
        /// Runs the whole range change on the model thread and marks the chart dirty afterwards.
        /// </summary>
        public Task SetDateRangeAsync(ContextRelativeDate startDate, ContextRelativeDate endDate, FrequencySetting freq)
        {
            return ChartDirtyActionOnModelThread(() => SetDateRange(startDate, endDate, freq));
        }

        /// <summary>
        /// A public wrapper around SetPeriod. Unlike SetPeriodAsync(Period), it does not change the
        /// period name.
        /// </summary>
        public Task SetPeriodAsync(ContextRelativeDate startDate, ContextRelativeDate endDate)
        {
            return ChartDirtyActionOnModelThread(() =>
                SetPeriod(startDate, endDate));
        }

        /// <summary>
        /// Unlike the range setters, this does not suppress handlers and does not call UpdateAsync
        /// itself.
        /// </summary>
        public Task SetStartDateAsync(ContextRelativeDate startDate)
        {
            return ChartDirtyActionOnModelThread(() => SetChartStartDate(startDate));
        }

        /// <summary>
        /// Sets only the end date. It does not re-check the index and does not deactivate the
        /// anchor tool.
        /// </summary>
        public Task SetEndDateAsync(ContextRelativeDate endDate)
        {
            return ChartDirtyActionOnModelThread(() =>
                _chart.SetEndDate(endDate));
        }

        /// <summary>
        /// Changes only the period name and leaves the chart clean. No start date is applied.
        /// </summary>
        public Task SetChartPeriodNameAsync(Period period)
        {
            return NonChartDirtyActionOnModelThread(() =>
                _chart.SetPeriodName(period));
        }

        /// <summary>
        /// Modifies the underlying chart model based on a drag and drop series event.
        /// </summary>
        public Task HandleFdsChartEvent(SeriesDropEventArgs args)
        {
            // Each drop overload passes its argument type to the drawing tools manager's matching
            // overload and marks the chart dirty.
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().ApplyFdsChartEvent(args));
        }

        /// <summary>
        /// Modifies the underlying chart model based on a drag and drop refline event.
        /// </summary>
        public Task HandleFdsChartEvent(ReferenceLineDropEventArgs args)
        {
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().ApplyFdsChartEvent(args));
        }

        /// <summary>
        /// Modifies the underlying chart model based on a drag and drop annotation event.
        /// </summary>
        public Task HandleFdsChartEvent(AnnotationDropEventArgs args)
        {
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().ApplyFdsChartEvent(args));
        }

        /// <summary>
        /// Updates the underlying chart model based on an event that an existing annotation is
        /// changed.
        /// </summary>
        public Task HandleFdsChartEvent(AnnotationTextChangedEventArgs args)
        {
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().ApplyFdsChartEvent(args));
        }

        /// <summary>
        /// Updates the underlying chart model based on an event that an existing annotation is
        /// changed.
        /// </summary>
        public Task HandleFdsChartEvent(TitleTextChangedEventArgs args)
        {
            // Title edits go to the chart itself with the plot name, attribute and new text, not
            // to the drawing tools manager.
            return ChartDirtyActionOnModelThread(() =>
                _chart.HandleTitleTextChanged(args.PlotName, args.Attribute, args.Text));
        }

        /// <summary>
        /// Updates the underlying chart model based on an event sent to plugin that a pick has occurred
        /// on the chart plot.
        /// </summary>
        public Task HandleFdsChartEvent(PickPointEventArgs args)
        {
            // Forwards the pick coordinates and the Y-axis number to the drawing tools manager.
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().HandlePickPointEvent(args.PlotName, args.XCoord, args.YCoord, args.YAxisNum));
        }

        /// <summary>
        /// Updates the underlying chart model based on an event sent to plugin that a pick has occurred
        /// on the chart plot.
        /// </summary>
        public Task HandleFdsChartEvent(TrendEventArgs args)
        {
            // Forwards the trend data for the named plot and series, with its Y-axis number.
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().HandleTrendEvent(args.PlotName, args.SeriesName, args.Data, args.YAxisNum));
        }

        public Task HandleFdsChartEvent(AxisChangedEventArgs args)
        {
            // Passes the series with its old and new axis so the drawing tools can follow the
            // move.
            return ChartDirtyActionOnModelThread(() =>
                _chart.GetDrawingToolsManager().HandleAxisChangedEvent(args.Series, args.OldAxis, args.NewAxis));
        }

        /// <summary>
        /// The chart is marked dirty only when HandleOnPick reports a change. The flag is shared by
        /// the two lambdas: the first sets it and the second reads it.
        /// </summary>
        public Task HandleFdsChartEvent(PickEventArgs args)
        {
            var setChartDirty = false;
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                () =>
                {
                    if (_chart.HandleOnPick(args.Data, args.Plot, args.Series))
                    {
                        setChartDirty = true;
                    }
                },
                () => { if (setChartDirty) { _chart.SetChartDirty(); } });
        }

        /// <summary>
        /// Translates the Win32 virtual key code with WPF's KeyInterop. Escape, Delete and the two
        /// Shift keys are handled, and every other key does nothing.
        /// </summary>
        public Task HandleFdsChartEvent(KeyUpEventArgs args)
        {
            var setChartDirty = false;

            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                () =>
                {
                    var hitKey = KeyInterop.KeyFromVirtualKey(args.CharHit);
                    switch (hitKey)
                    {
                        case Key.Escape:
                            // Escape cancels the active drawing tool and zoom without marking the
                            // chart dirty.
                            _chart.GetDrawingToolsManager().DeactivateActiveToolAndZoom();
                            break;
                        case Key.Delete:
                            // Only Delete can mark the chart dirty, and only when the chart
                            // reports that something was removed.
                            setChartDirty = _chart.HandleDeleteKey();
                            break;
                        case Key.LeftShift:
                        case Key.RightShift:
                            // Both Shift keys go to the same key-up handler.
                            _chart.GetDrawingToolsManager().HandleKeyUp();
                            break;
                    }
                },
                () => { if (setChartDirty) { _chart.SetChartDirty(); } });
        }

        public Task HandleFdsChartCancelMode(CancelModeEventArgs args)
        {
            // The null-conditional call makes this a no-op when the chart has no drawing tools
            // manager.
            return NonChartDirtyActionOnModelThread(() => _chart.GetDrawingToolsManager()?.HandleCancelModeEvent(args));
        }

        /// <summary>
        /// Zoom changes update the model's zoom properties. For a price chart, the PCM processor's
        /// sliders are recalculated as well.
        /// </summary>
        public Task HandleFdsChartZoomUpdate()
        {
            return NonChartDirtyActionOnModelThread(() =>
                {
                    _chart.HandleZoomUpdate();
                    // The cast leaves null for other chart types, so the slider step is skipped
                    // for them.
                    var priceChart = _chart as ICS_PriceChart;
                    priceChart?.PcmProcessor.RecalculateSliders();
                }
            ); // update zoom properities on model thread 
        }

        /// <summary>
        /// Builds a request group that disallows the cache, so the update fetches fresh data
        /// instead of reusing cached results.
        /// </summary>
        public Task ForceUpdateAsync()
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                var state = new DataRequestGroup
                {
                    CanUseCache = false
                };
                _chart.Update(state);
            });
        }

        /// <summary>
        /// Reads the current definition on the model thread without marking the chart dirty.
        /// </summary>
        public Task<ChartTypeDefinition> GetCurrentBehaviorDefintion()
        {
            return Coordinator.ScheduleOnModel(() => _chart.GetCurrentChartTypeDefintion(), TaskCreationOptions.None);
        }

        /// <summary>
        /// Debounces updates. Each call bumps the counter and keeps its own snapshot. When the
        /// operation runs, it updates only if no later call has bumped the counter again. Example:
        /// calls A and B make the counter 1 and then 2 before A runs; A sees 1 against 2 and skips,
        /// and B sees 2 against 2 and updates.
        /// </summary>
        public Task UpdateAsync()
        {
            _updateAsyncCounter++;
            // Take a copy because UI code may overwrite the counter due to volatile reads...
            Int64 currentUpdateCount = _updateAsyncCounter;
            // Scheduled as a state-volatile named operation. The comparison happens when the
            // operation starts, not when it is scheduled.
            return Coordinator.ScheduleOperation(
                () =>
                {
                    // ... if update counter has increased, previously scheduled update should cancel.
                    if (currentUpdateCount == _updateAsyncCounter)
                    {
                        _chart.Update();
                    }
                },
                OperationBehavior.StateVolatile,
                "Updating Chart");
        }

        /// <summary>
        /// Schedules the same operation as UpdateAsync, but without the counter, so every call
        /// results in an update.
        /// </summary>
        public Task GenerateUpdateAsyncTask()
        {
            return
                Coordinator.ScheduleOperation(
                    _chart.Update,
                    OperationBehavior.StateVolatile,
                    "Updating Chart");           
        }

        /// <summary>
        /// Refreshes the chart's properties on the model thread without a full data update.
        /// </summary>
        public Task UpdatePropertiesOnlyAsync()
        {
            return Coordinator.ScheduleOnModel(_chart.UpdatePropertiesOnly, TaskCreationOptions.None);
        }

        /// <summary>
        /// Recalculates converted economic series after a frequency change. On the calling thread
        /// it builds a request from each adapter item whose name matches a series proxy. On the
        /// model thread it runs the service call, writes back the returned formula and label, and
        /// reprocesses every plot's adapter. The returned task covers that reprocessing.
        /// </summary>
        public Task RecalculateSeriesForFrequencyChangeAsync(List<KeyValuePair<string, string>> currentFreqs)
        {
            // Maps series name to original frequency id, for example [("S1","M")] becomes
            // {"S1":"M"}. ToDictionary throws if a name appears twice.
            var frequencyDictionary = currentFreqs.ToDictionary(freq => freq.Key, freq => freq.Value);
            if (!ChartTypeBehavior.CanResampleEconSeries)
            {
                return Tasks.NoOp;
            }

            IDictionary<string, ICS_Adapter> plotToAdapterDict = new Dictionary<string, ICS_Adapter>() ;
            // Fetches one adapter per plot by plot name with an empty ticker. Dictionary.Add
            // throws if two plots share a name.
            _plotProxies.ForEach(plot => plotToAdapterDict.Add(plot.PlotName, _chart.GetAdapter(plot.PlotName, "")));

            // Resolves the protocol factory up front. The service lookup throws if the factory is
            // not registered.
            var eaProtocolFactory = _chart.State.ServiceProvider.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
            var request = EaServiceRecalculateSeriesRequest.CreatePostRequest();
            // This is a deferred query. It is enumerated once here to build the request and again
            // on the model thread, reading the adapters' DataItems each time.
            IEnumerable<ICS_Adapter.Data> dataItems = 
                plotToAdapterDict.Values.SelectMany(adapter => adapter.DataItems);

            dataItems.ForEach(item =>
                {
                    // Items with no series proxy of the same name are left out of the request.
                    SeriesProxy series = _seriesObjects.FirstOrDefault(s => s.Name.Equals(item.Name));
                    if (series != null)
                    {
                        // When the name is absent, FirstOrDefault on KeyValuePair returns a
                        // default pair whose Value is null. That null is sent as the original
                        // frequency.
                        KeyValuePair<string, string> currFreqValuePair =
                            currentFreqs.FirstOrDefault(k => k.Key.Equals(series.Name));
                        // The series name is sent as the service series id. The response is
                        // matched back to adapter items by that id.
                        request.AddRecalcItem(
                            item.Formula,                     // new formula
                            series.ConversionMethod.GetDescription(),
                            series.DistributionMethod.GetDescription(),
                            ((int)series.NAHandlingMethod).ToString(),
                            currFreqValuePair.Value, // Original frequency info
                            series.GetFullyResolvedFrequency().Id, // New frequency info
                            series.Name);  // Service series ID
                    }
                });

            // Cleared here, on the calling thread, before the service call runs, so later
            // single-series frequency changes trigger recalculation again.
            IsBatchUpdatingSeriesFrequencies = false;

            List<Task> tasks = new List<Task>();
            // Seeding the list with a completed task keeps Task.WhenAll from receiving an empty
            // list when no plot has an adapter.
            tasks.Add(Tasks.NoOp);

            return Coordinator.ScheduleOnModel(() =>
            {                          
                // The protocol executes synchronously inside the model-thread action.
                var recalculateResponse = eaProtocolFactory.CreateProtocol<List<EaServiceRecalculateSeriesResponse>>()
                                .Execute(request);

                // This single test covers a null response, null data and an empty list. In each
                // case nothing is written back and the adapters are not reprocessed.
                if (recalculateResponse?.ResponseData?.Any() != true)
                {
                    return Tasks.NoOp;
                }

                IEnumerable<EaServiceRecalculateSeriesResponse> recalcResponseItems = recalculateResponse.ResponseData;
                dataItems.ForEach(item =>
                    {
                        // Items the service did not return are left unchanged.
                        var recalcReponse = recalcResponseItems.FirstOrDefault(res => res.SeriesId.Equals(item.Name));
                        if (recalcReponse != null)
                        {
                            item.Formula = recalcReponse.Fql;
                            item.Description = recalcReponse.Label;
                            // The original frequency comes from the caller's map when the item is
                            // listed there. Otherwise the item's current frequency is kept.
                            item.OriginalFrequency = frequencyDictionary.ContainsKey(item.Name) ? 
                                                        frequencyDictionary[item.Name] : item.Frequency;
                            // Marking the item updated lets the adapter processing below treat it
                            // as changed.
                            item.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
                        }
                    });

                _plotProxies.ForEach(plot =>
                {
                    ICS_Adapter adapter;
                    // Plots added after the map was built have no entry, so TryGetValue leaves
                    // adapter null and they are skipped.
                    plotToAdapterDict.TryGetValue(plot.PlotName, out adapter);
                    if (adapter != null)
                    {
                        tasks.Add(ProcessAdapterAsync(plot.PlotName, adapter));
                    }
                });

                // Unwrap flattens the model-thread Task<Task> into one task that completes when
                // every adapter has been processed.
                return Task.WhenAll(tasks.ToArray());
            }, TaskCreationOptions.None).Unwrap();
 
          }

        /// <summary>
        /// The same request, response and reprocess flow as the recalculation above, but it sends
        /// only the new frequency. It does not set OriginalFrequency and does not touch the batch
        /// flag.
        /// </summary>
        public Task UpdateResampleSettingsAsync()
        {
            if (!ChartTypeBehavior.CanResampleEconSeries)
            {
                return Tasks.NoOp;
            }

            IDictionary<string, ICS_Adapter> plotToAdapterDict = new Dictionary<string, ICS_Adapter>();
            // Builds the same per-plot adapter map, with the same duplicate-name throw from
            // Dictionary.Add.
            _plotProxies.ForEach(plot => plotToAdapterDict.Add(plot.PlotName, _chart.GetAdapter(plot.PlotName, "")));

            var eaProtocolFactory = _chart.State.ServiceProvider.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
            var request = EaServiceChangeResampleRequest.CreatePostRequest();
             
            // Also deferred, so the second enumeration on the model thread reads the adapters'
            // items again.
            IEnumerable<ICS_Adapter.Data> dataItems = 
                plotToAdapterDict.Values.SelectMany(adapter => adapter.DataItems);

            dataItems.ForEach(item =>
            {
                SeriesProxy series = _seriesObjects.FirstOrDefault(s => s.Name.Equals(item.Name));
                if (series != null)
                {
                    // Argument order: current formula, conversion method, distribution method, NA
                    // handling code as a number string, new frequency id and series name.
                    request.AddResampleItem(
                        item.Formula, // original fql
                        series.ConversionMethod.GetDescription(),
                        series.DistributionMethod.GetDescription(),
                        ((int)series.NAHandlingMethod).ToString(),
                        series.GetFullyResolvedFrequency().Id,  // New frequency info
                        series.Name);  // Service series ID
                }
            });

            List<Task> tasks = new List<Task>();
            // Seeded with a completed task so WhenAll always receives at least one task.
            tasks.Add(Tasks.NoOp);

            return Coordinator.ScheduleOnModel(() =>
            {
                EaServiceResponse<List<EaServiceChangeResampleResponse>> resampleResp =
                    eaProtocolFactory.CreateProtocol<List<EaServiceChangeResampleResponse>>()
                    .Execute(request);

                // These explicit null and empty checks are the same test that the recalculation
                // method writes with null-conditionals.
                if ((resampleResp == null) || (resampleResp.ResponseData == null) || (resampleResp.ResponseData.Any() != true))
                {
                    return Tasks.NoOp;
                }

                IEnumerable<EaServiceChangeResampleResponse> resampleResponseItems = resampleResp.ResponseData;

                dataItems.ForEach(item =>
                {
                  // Matched by service series id, which was the series name in the request.
                  var resampleReponse = resampleResponseItems.FirstOrDefault(res => res.SeriesId.Equals(item.Name));
                  if (resampleReponse != null)
                  {
                      item.Formula = resampleReponse.Fql;
                      item.Description = resampleReponse.Label;
                      item.State = ICS_Adapter.Data.SeriesState.SS_UPDATED;
                  }
                });

                // Reprocesses each plot's adapter as its own long-running operation and gathers
                // the tasks into one.
                _plotProxies.ForEach(plot =>
                {
                    ICS_Adapter adapter;
                    plotToAdapterDict.TryGetValue(plot.PlotName, out adapter);
                    if (adapter != null)
                    {
                        tasks.Add(ProcessAdapterAsync(plot.PlotName, adapter));
                    }
                });

                return Task.WhenAll(tasks.ToArray());
            }, TaskCreationOptions.None).Unwrap();
        }

        public string Calendar
        {
            get { return _calendar.Value; }
        }

        public string HistoricalCalendar
        {
            get { return _historicalCalendar.Value; }
        }

        /// <summary>
        /// Logs only when the calendar string differs from the chart's. The assignment always marks
        /// the chart dirty.
        /// </summary>
        public Task SetCalendarAsync(string calendar)
        { 
            if (calendar != _chart?.Calendar)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartCalendar", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey,
                        calendar         = calendar
                    }
                );
            }

            return ChartDirtyActionOnModelThread(() =>
                _chart.Calendar = calendar);
        }

        public FrequencySetting Frequency
        {
            get { return _frequency.Value; }
        }

        /// <summary>
        /// Logs the new frequency's short description when it differs by reference or equality from
        /// the chart's frequency. Setting the frequency raises the bound property's change, which
        /// schedules UpdateAsync once initialized.
        /// </summary>
        public Task SetFrequencyAsync(FrequencySetting frequency)
        {
            if (frequency != _chart?.Frequency)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartFrequency", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey,
                        frequency        = frequency.ShortDisplayDescription
                    }
                );
            }

            return ChartDirtyActionOnModelThread(() =>
                _chart.Frequency = frequency);
        }

        public bool IsRightPanelPluginEnabled
        {
            get { return _isRightPanelPluginEnabled.Value; }
        }

        /// <summary>
        /// The panel flag is stored without marking the chart dirty, although a change is still
        /// logged.
        /// </summary>
        public Task SetRightPanelEnabledAsync(bool isEnabled)
        {
            if (isEnabled != _chart?.IsRightPanelPluginEnabled)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartRightPanelEnabled", () =>
                    new
                    {
                        chartGuid          = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey   = _chart.ChartTypeBehaviorKey,
                        isRightPanelPlugin = isEnabled
                    }
                );
            }

            return NonChartDirtyActionOnModelThread(() =>
                _chart.IsRightPanelPluginEnabled = isEnabled);
        }

        public bool SupportsComparison
        {
            get { return _supportsComparison.Value; }
        }

        public DrawingToolManagerProxy DrawingToolManager
        {
            get { return _drawingToolManager.Value; }
        }

        public DocumentInfo DocumentInfo
        {
            // Reads the chart directly on the calling thread. The bound _documentInfo field is not
            // used here.
            get { return _chart.ChartDocumentInfo; }
        }

        public bool IsEmpty
        {
            get { return _isEmpty.Value; }
        }

        /// <summary>
        /// Returns a fresh set on each call, so changes to it never reach the chart. A null bound
        /// collection gives an empty set.
        /// </summary>
        public ISet<string> DefaultEnabledDataIds
        {
            get
            {
                var ids = _defaultEnabledDataIds.Value;
                return new HashSet<string>(ids ?? Enumerable.Empty<string>());
            }
        }

        /// <summary>
        /// The scheduled task is not returned, so callers cannot await it or observe its failure.
        /// The chart runs a full update only when the setter reports through its out parameter that
        /// one is needed.
        /// </summary>
        public void SetDefaultEnabledDataIdAsync(string toSet, bool isOn)
        {
            NonChartDirtyActionOnModelThread(() =>
            {
                var updateChart = false;
                _chart.SetDefaultEnabledOptionalDataId(toSet, isOn, out updateChart);
                if (updateChart)
                {
                    _chart.Update();
                }
            });
        }

        public bool FillEmptyBins
        {
            get { return _fillEmptyBins.Value; }
        }

        /// <summary>
        /// Stores the fill setting without marking the chart dirty. A change is logged first.
        /// </summary>
        public Task SetFillEmptyBinsAsync(bool fillEmptyBins)
        {
            if (fillEmptyBins != _chart?.FillEmptyBins)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartFillEmptyBins", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey,
                        fillEmptyBins    = fillEmptyBins
                    }
                );
            }

            return NonChartDirtyActionOnModelThread(() =>
                _chart.FillEmptyBins = fillEmptyBins);
        }

        public YAxisPosition PrimaryYAxisPosition
        {
            get { return _primaryYAxisPosition.Value; }
        }

        public EndOfLineLabelsType EndOfLineLabelsMode
        {
            get { return _endOfLineLabelsMode.Value; }
        }

        /// <summary>
        /// Requires both that end-of-line labels can change and that the new mode is in the
        /// behavior's supported list. Unlike the helper-based setters, the dirty mark is set inside
        /// the same model-thread action.
        /// </summary>
        public Task SetEndOfLineLabelsModeAysnc(EndOfLineLabelsType newMode)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeEndOfLineLabels &&
                                       ChartTypeBehavior.SupportedEndOfLineLabelsTypes.Contains(newMode));
            if (newMode != _chart.EndOfLineLabelsMode)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartEOLLabel", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        mode             = newMode,
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey
                    }
                );
            }

            // Assignment and dirty mark run together on the model thread.
            return Coordinator.ScheduleOnModel(() =>
            {
                _chart.EndOfLineLabelsMode = newMode;
                _chart.SetChartDirty();
            }, TaskCreationOptions.None);
        }

        public StatsDisplayType StatsDisplayMode
        {
            get { return _statsDisplayMode.Value; }
        }

        /// <summary>
        /// Requires statistics support. Each call marks the chart dirty, whether or not the mode
        /// changed.
        /// </summary>
        public Task SetStatsDisplayModeAsync(StatsDisplayType newMode)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.SupportsFdsStats);
            return Coordinator.ScheduleOnModel(() =>
            {
                _chart.StatsDisplayMode = newMode;
                _chart.SetChartDirty();
            }, TaskCreationOptions.None);
        }

        public LabelPosition LabelPos
        {
            get { return _labelPos.Value; }
        }

        /// <summary>
        /// Has no capability check. It always marks the chart dirty in the same model action.
        /// </summary>
        public Task SetStatsLabelPositionAsync(LabelPosition newPos)
        {
            return Coordinator.ScheduleOnModel(() =>
            {
                _chart.LabelPos = newPos;
                _chart.SetChartDirty();
            }, TaskCreationOptions.None);
        }

        /// <summary>
        /// Builds every proxy property against the chart, subscribes to chart events and hooks the
        /// series collection. The date and frequency update handlers are connected only after the
        /// base class's initialization task runs to completion on the UI thread.
        /// </summary>
        protected ChartProxy(ICS_Chart chart, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(chart, coordinator, proxyFactory)
        {
            _chart = chart;
            // Model events are marshalled to the UI thread in OnChartEvent.
            _chart.IcsChartEventRaised += OnChartEvent;
            // The factory turns each model plot in the chart's "Plots" collection into a
            // PlotProxy.
            _plotProxies = TransformCollection<ICS_Plot, PlotProxy>(PlotProxiesPropertyName, chart,
                proxyFactory.GetPlotProxy, "Plots");
            _fdsStatsProxy = TransformProperty<FdsStatsSeriesFdsChartPropertyInfo, FDSStatsSeriesPropertyInfoProxy>(
                FdsStatsProxyPropertyName, _chart, proxyFactory.GetFDSStatsSeriesPropertyProxy,
                ICS_Chart.FDSStatsPropertyName);

            _startDate = BindProperty<ContextRelativeDate>("StartDate", chart);
            _endDate = BindProperty<ContextRelativeDate>("EndDate", chart);

            _isRightPanelPluginEnabled = BindProperty<bool>("IsRightPanelEnabled", _chart);
            _supportsComparison = BindProperty<bool>("SupportsComparison", _chart);
            _documentInfo = BindProperty<DocumentInfo>("ChartDocumentInfo", _chart);
            // The three-argument form gives the proxy property name and the model property name
            // separately. Here both are "IsEmpty".
            _isEmpty = BindProperty<bool>(IsEmptyPropertyName, _chart, "IsEmpty");
            _calendar = BindProperty<string>("Calendar", chart);
            _historicalCalendar = BindProperty<string>("HistoricalCalendar", chart);

            _alternatingBackground = BindProperty<AlternatingBackgroundData>("AlternatingBackground", chart);
            _defaultEnabledDataIds = BindCollection<string>("DefaultEnabledDataIds", chart);
            _isTopPanelEnabled = BindProperty<bool>("TopPanelEnabled", chart);
            _homeExchange = BindProperty<string>(ICS_Chart.HomeExchangePropertyName, _chart);
            _isTypeAheadPrimaryOnly = BindProperty<bool>(ICS_Chart.TypeAheadPrimaryOnlyPropertyName, _chart);
            // Bound to the model property under the key "ICS_CHART_ID".
            _chartChannelId = BindProperty<int>("ICS_CHART_ID", _chart);
            _canAcceptIdentifiers = BindProperty<bool>("CanAcceptIdentifiers", _chart);
            _chartTypeOptions = BindProperty<ChartBehavior>("ChartTypeBehavior", _chart);
            _frequency = BindProperty<FrequencySetting>("Frequency", chart);
            // The graph-all and ID-lock flags come from the chart's IDManager.
            _isGraphAllMode = BindProperty<bool>("IsGraphAllMode", chart.IDManager);
            _isIDLocked = BindProperty<bool>("IsIDLocked", chart.IDManager);
            _isPrePostTradingEnabled = BindProperty<bool>("IsPrePostTradingEnabled", chart);

            // The drawing tool manager proxy is made once from the chart's manager. Later
            // replacements of that manager are not reflected here.
            _drawingToolManager = CreateProperty(DrawingToolManagerPropertyName,
                ProxyFactory.GetDrawingToolManagerProxy(_chart.GetDrawingToolsManager()));

            // The proxy exposes "CanOpenTopPanel", but the model property is "CanTopPanelOpen".
            _canOpenTopPanel = BindProperty<bool>(CanOpenTopPanelPropertyName, _chart, "CanTopPanelOpen");
            _endOfLineLabelsMode = BindProperty<EndOfLineLabelsType>(ICS_Chart.EndOfLineLabelsModePropertyName, _chart);
            _statsDisplayMode = BindProperty<StatsDisplayType>(ICS_Chart.StatsDisplayModePropertyName, _chart);
            _labelPos = BindProperty<LabelPosition>(ICS_Chart.LabelPosPropertyName, _chart);
            // Watches the model's "ZoomPlot" and reduces it to a non-null check.
            _zoomPlotEnabled = TransformProperty<ZoomPlot, bool>(ZoomPlotEnabledPropertyName, _chart,
                zp => zp != null, "ZoomPlot");
            // A plain observable value, seeded once with the chart type at construction.
            _chartType = CreateProperty(ChartTypePropertyName, _chart.GetChartType());
            _doesUserWantTopPanelOpen = BindProperty<bool>("DoesUserWantTopPanelOpen", chart);
            // This overload takes the model collection name before the factory, which is the
            // reverse of the plot collection call above.
            _seriesObjects = TransformCollection<ICS_Series, SeriesProxy>(SeriesObjectsPropertyName, _chart,
                ICS_Chart.SeriesObjectsPropertyName, proxyFactory.GetSeriesProxy);

            // Subscribed after _seriesObjects exists. Series present before this point get
            // listeners only through a later Reset or Add.
            _seriesObjects.CollectionChanged += SeriesObjectsCollectionChanged;
            
            _fillEmptyBins = BindProperty<bool>("FillEmptyBins", _chart);
            _primaryYAxisPosition = BindProperty<YAxisPosition>(PrimaryYAxisPositionPropertyName, _chart, "PrimaryYAxisPosition");
            _chartTypeBehaviorKey = BindProperty<string>(ChartTypeBehaviorKeyPropertyName, _chart, "ChartTypeBehaviorKey");

            // OnInitialization runs only if initialization succeeded. A faulted or cancelled
            // initialization leaves the date and frequency handlers detached.
            coordinator.ContinueOnUI(EnsureInitializedAsync(),
                OnInitialization,
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Does nothing unless the behavior allows resampling economic series. Remove and Move
        /// changes attach nothing.
        /// </summary>
        private void SeriesObjectsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (!ChartTypeBehavior.CanResampleEconSeries)
            {
                return;
            }
            if (e.Action == NotifyCollectionChangedAction.Reset ||
                e.Action == NotifyCollectionChangedAction.Add ||
                e.Action == NotifyCollectionChangedAction.Replace)
            {
                // For a Reset, NewItems is null, which attaches listeners to every current series.
                AddSeriesFrequencyListeners(e.NewItems);
            }
        }

        /// <summary>
        /// A null list means every series. Otherwise only series contained in the list get a
        /// handler. Each call adds a handler, so the same series could receive more than one across
        /// several events.
        /// </summary>
        private void AddSeriesFrequencyListeners(System.Collections.IList newSeries)
        {
            SeriesObjects.ForEach(s =>
            {
                if ((null == newSeries) || (true == newSeries.Contains(s)))
                {
                    s.AddFrequencyChangedEventHandler(SeriesFrequencySettingChanged);
                }
            });
        }

        /// <summary>
        /// Skipped while a batch frequency update is in progress. Otherwise it recalculates just
        /// the changed series, using the old frequency id as its original frequency.
        /// </summary>
        private void SeriesFrequencySettingChanged(object sender, ValueChangedEventArgs<FrequencySetting> e)
        {
            if (IsBatchUpdatingSeriesFrequencies)
            {
                return;
            }

            // oldValue should never be null.
            if (e.OldValue != null)
            {
                List<KeyValuePair<string, string>> tempValues = new List<KeyValuePair<string, string>>();
                // The sender is cast to the bound frequency property. The cast throws if another
                // sender type raises this handler.
                BoundProperty<FrequencySetting> series = (BoundProperty<FrequencySetting>) sender;
                // For example, a property named "S1" changing from a frequency with id "M" gives
                // [("S1","M")].
                tempValues.Add(
                    new KeyValuePair<string, string>(series.Name, e.OldValue.Id));
                 // The task is not awaited, so the handler returns at once.
                 RecalculateSeriesForFrequencyChangeAsync(tempValues);
            }
        }

        public int ChartChannelId
        {
            get { return _chartChannelId.Value; }
        }

        public bool DoesUserWantTopPanelOpen { get { return _doesUserWantTopPanelOpen.Value; } }

        /// <summary>
        /// An event that gets raised only when a property of this model changes and
        /// is send from the UI thread.  It would be better if there was a mirror
        /// event raised from the model thread, so we don't depend on the UI.  but
        /// for any class inheriting from this we don't have the ability to attach
        /// to the model.  for now, properties used by the UI thread are all we need.
        /// </summary>
        public WeakAwareEvent<ICS_ChartEventArgs> ChartEvent = new WeakAwareEvent<ICS_ChartEventArgs>();

        /// <summary>
        /// From here on, start date, end date and frequency changes schedule chart updates.
        /// </summary>
        private void OnInitialization()
        {
            ManageUpdateOnChangeEvents(true);
        }

        /// <summary>
        /// The object of this function is to connect/disconnect the date and frequency properties
        /// to "OnChangeEvent".  This way the model can be updated in response to an external change (UI interaction).  The
        /// rendering of the model is then queued.
        /// </summary>
        /// <param name="connect">Does the method wire or delink events.</param>
        /// <remarks>
        /// Fires:
        ///     StartDatePropertyChanged
        ///     EndDatePropertyChanged
        ///     FrequencyPropertyChanged
        /// </remarks>
        private void ManageUpdateOnChangeEvents(bool connect)
        {
            // Attach and detach use the same handler, so a matched detach and attach leave exactly
            // one subscription.
            if (connect)
            {
                _startDate.ValueChanged += OnChangeEvent;
                _endDate.ValueChanged += OnChangeEvent;
                _frequency.ValueChanged += OnChangeEvent;
            }
            else
            {
                _startDate.ValueChanged -= OnChangeEvent;
                _endDate.ValueChanged -= OnChangeEvent;
                _frequency.ValueChanged -= OnChangeEvent;
            }
        }

        /// <summary>
        /// Routine fired by modification of the above properties.
        /// </summary>
        private void OnChangeEvent(object a, object b)
        {
            // The arguments are ignored. Rapid changes collapse into one update through
            // UpdateAsync's counter.
            UpdateAsync();
        }

        /// <summary>
        /// Disconnect/Connect to all Changed events for this model and all child objects.
        /// </summary>
        private RAIIWrapper SuppressUpdateOnChangeEvents()
        {
            // The first delegate detaches the handlers and the second reattaches them. Callers
            // wrap it in using, so the handlers come back when the block ends.
            return new RAIIWrapper(
                () => ManageUpdateOnChangeEvents(false),
                () => ManageUpdateOnChangeEvents(true));
        }

        public string HomeExchange { get { return _homeExchange.Value; } }
        public bool IsTypeAheadPrimaryOnly { get { return _isTypeAheadPrimaryOnly.Value; } }

        /// <summary>
        /// Checks each top-level series and then its comparison series, one level deep, in
        /// collection order. The first name match is returned, and null if there is none.
        /// </summary>
        public SeriesProxy GetSeries(string seriesName)
        { 
            foreach (var series in SeriesObjects)
            {
                if (series.Name == seriesName)
                {
                    return series;
                }

                foreach (var compSeries in series.GetComparisonSeries())
                {
                    if (compSeries.Name == seriesName)
                    {
                        return compSeries;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Logs only when the zoom plot is explicitly disabled, not when the chart is null. The
        /// returned proxy is produced on the UI thread and awaited until it has initialized.
        /// </summary>
        public Task<PlotProxy> EnableZoomPlotAsync()
        {
            if (_chart?.ZoomPlotEnabled == false)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "EnableZoomPlot", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey
                    }
                );
            }
            // The model call returns the zoom plot model, which the continuation turns into a
            // proxy.
            var zpTask = ChartDirtyActionOnModelThread(() => _chart.EnableZoomPlot());
            return Coordinator.ContinueOnUI(zpTask,
                plot => ProxyFactory.GetPlotProxy(plot),
                TaskContinuationOptions.OnlyOnRanToCompletion).Then(p => p.EnsureInitializedAsync());
        }

        /// <summary>
        /// Disables the zoom plot on the model thread and marks the chart dirty.
        /// </summary>
        public Task DisableZoomPlotAsync()
        {
            return ChartDirtyActionOnModelThread(() => _chart.DisableZoomPlot());
        }

        public bool ZoomPlotEnabled
        {
            get { return _zoomPlotEnabled.Value; }
        }

        /// <summary>
        /// When no type is given, the plot type defaults to "ICS Plot". The second argument to
        /// AddNewPlot is always true here.
        /// </summary>
        public Task<PlotProxy> AddPlotAsync(string plotType = "ICS Plot")
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanAddPlots);
            // The chart's capability was checked on the calling thread above. The model returns
            // the new plot, which is turned into a proxy on the UI thread.
            var addPlotTask = ChartDirtyActionOnModelThread(() => _chart.AddNewPlot(plotType, true));
            return Coordinator.ContinueOnUI(addPlotTask,
                plot => ProxyFactory.GetPlotProxy(plot),
                TaskContinuationOptions.OnlyOnRanToCompletion).Then(p => p.EnsureInitializedAsync());
        }

        /// <summary>
        /// The plot name is read on the calling thread before scheduling, so the model action does
        /// not touch the proxy.
        /// </summary>
        public Task DeletePlotAsync(PlotProxy plot)
        {
            ChartTypeContract.Requires(plot.ChartTypeBehavior.CanBeRemoved);
            var name = plot.PlotName;
            return ChartDirtyActionOnModelThread(() =>
            {
                // The delete is followed by a properties-only refresh instead of a full data
                // update.
                _chart.DeletePlot(name);
                _chart.UpdatePropertiesOnly();
            });
        }

        /// <summary>
        /// Has no capability check, unlike deleting or inserting.
        /// </summary>
        public Task ClearPlotAsync(PlotProxy plot)
        {
            var plotName = plot.PlotName;
            return ChartDirtyActionOnModelThread(() =>
            {
                _chart.ClearPlot(plotName);
                _chart.UpdatePropertiesOnly();
            });
        }

        /// <summary>
        /// Inserts a new plot after the named plot and refreshes properties only.
        /// </summary>
        public Task InsertAfterPlotAsync(PlotProxy plot)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanAddPlots);
            var plotName = plot.PlotName;
            return ChartDirtyActionOnModelThread(() =>
            {
                _chart.InsertAfterPlot(plotName);
                _chart.UpdatePropertiesOnly();
            });
        }

        /// <summary>
        /// Logs whenever the chart exists, whether or not the sizes change.
        /// </summary>
        public Task SizePlotsEquallyAsync()
        {
            if (_chart != null)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SizePlotsEqually", () =>
                    new
                    {
                        chartGuid        = _chart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartBehaviorKey = _chart.ChartTypeBehaviorKey
                    }
                );
            }
            return ChartDirtyActionOnModelThread(() => _chart.SizePlotsEqually());
        }

        /// <summary>
        /// Runs every chart event on the UI thread. Annotation menu changes are routed to the
        /// owning plot or series first, then all subscribers of ChartEvent are notified.
        /// </summary>
        private void OnChartEvent(object sender, ICS_ChartEventArgs args)
        {
            Coordinator.ScheduleOnUI(() =>
            {
                var menuArgs = args as AnnotationMenuChangedArgs;
                if (menuArgs != null)
                {
                    HandleAnnotationMenuUpdate(menuArgs);
                }
                ChartEvent?.Invoke(this, args);
            }, TaskCreationOptions.None);
        }

        /// <summary>
        /// given a clicked-on item, determine if it is plot or series and update its
        /// menu state/model.
        /// </summary>
        private void HandleAnnotationMenuUpdate(AnnotationMenuChangedArgs args)
        {
            // A plot whose name matches takes precedence over a series with the same name.
            var parent = PlotProxies.FirstOrDefault(prox => prox.PlotName == args.ParentObjectName);
            if (parent != null)
            {
                parent.OnAnnotationMenuInfoChanged(args);
                return;
            }
            var parentSeries = GetSeriesProxyByName(args.ParentObjectName);
            // Nothing happens when neither a plot nor a series matches.
            parentSeries?.OnAnnotationMenuInfoChanged(args);
        }

        /// <summary>
        /// Given a series name, finds the proxy object for the series.
        /// could be on any plot.
        /// </summary>
        private SeriesProxy GetSeriesProxyByName(String name)
        {
            // Searches each plot's own series list, not SeriesObjects, and does not look at
            // comparison series. The first match ends both loops.
            SeriesProxy series = null;
            foreach (var plot in PlotProxies)
            {
                foreach (var serie in plot.Series)
                {
                    if (serie.Name == name)
                    {
                        series = serie;
                        break;
                    }
                }
                if (series != null)
                    break;
            }
            return series;
        }

        /// <summary>
        /// Extrapolates necessary information from the checkpoint XML string and
        /// sets the chart and axis state as expected by the ChartPlugin.  Refreshing
        /// the chart directly after calling this method will result in a chart
        /// that appears to be a duplicate of the original, checkpoint-producing chart.
        /// </summary>
        /// <param name="fdsChartXml">The fdsChart format XML string.</param>
        /// <param name="setChartDirty">
        /// If true, calls SetChartDirty() when finished..
        /// Used to not dirty chart when chart is loading.
        /// </param>
        public Task ApplyFdsChartChangeCheckpointXmlAsync(string fdsChartXml, bool setChartDirty)
        {
            // Parses the XML, applies the parsed checkpoint if it is not empty, then hands the raw
            // XML to the chart and runs a full update. The dirty mark depends on the caller's
            // flag.
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                () =>
                {
                    var cscp = new ChartStateCheckpointParser(fdsChartXml);
                    ApplyChangesFromCheckPointHelper(cscp);

                    _chart.ApplyFdsChartChangeCheckpointXml(fdsChartXml);
                    _chart.Update();
                },
                () => { if (setChartDirty) { _chart.SetChartDirty(); } });
        }

        /// <summary>
        /// Every chart has two types of states: ChartState and AxisState.  ChartState refers to 
        /// existing chart objects (i.e. chart annotations, ref lines) and AxisState refers to
        /// grid, panner, etc. which can be changed without actual redrawing of existing chart artifacts.
        /// graded from the info necessary to change the drawn chart and update the 
        /// drawn chart to reflect the new checkpoint data state.
        /// </summary>
        public Task ApplyChangesFromCheckPointAsync(ChartStateCheckpointParser cscp, bool setChartDirty)
        {
            // Applies an already parsed checkpoint without a chart update. Dirtying is controlled
            // by the flag.
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                () => { ApplyChangesFromCheckPointHelper(cscp); },
                () => { if (setChartDirty) { _chart.SetChartDirty(); } });
        }

        private void ApplyChangesFromCheckPointHelper(ChartStateCheckpointParser cscp)
        {
            // An empty checkpoint changes nothing.
            if (cscp.IsEmpty())
            {
                return;
            }
            _chart.ApplyChangesFromCheckPoint(cscp);
        }

        /// <summary>
        /// Adding, removing and handling annotations each run on the model thread and mark the
        /// chart dirty.
        /// </summary>
        public Task AddAnnotationAsync(SelectedAnnotation sa, string series)
        {
            return ChartDirtyActionOnModelThread(() => _chart.AddAnnotation(sa, series));
        }

        public Task RemoveAnnotationAsync(SelectedAnnotation sa, string series)
        {
            return ChartDirtyActionOnModelThread(() => _chart.RemoveAnnotation(sa, series));
        }

        public Task HandleAnnotationAsync(SelectedAnnotation sa, string parentName)
        {
            return ChartDirtyActionOnModelThread(() => _chart.HandleAnnotation(sa, parentName));
        }

        public Task<IEnumerable<SelectedAnnotation>> GetSelectedAnnotationsAsync(string parentName)
        {
            // A read-only query that runs on the model thread without marking the chart dirty.
            return Coordinator.ScheduleOnModel(() => _chart.GetSelectedAnnotations(parentName), TaskCreationOptions.None);
        }

        /// <summary>
        /// Requires the chart's capability and, when the series belongs to a plot, that plot's
        /// capability too. The duplicate is made on the model thread by name, with a null second
        /// argument.
        /// </summary>
        public Task DuplicateSeriesAsync(SeriesProxy series)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanAddSeries);
            if (series.Parent is PlotProxy)
            {
                var plotProxy = (PlotProxy)series.Parent;
                ChartTypeContract.Requires(plotProxy.ChartTypeBehavior.CanAddSeries);
            }

            var seriesName = series.Name;
            return ChartDirtyActionOnModelThread(() => _chart.DuplicateSeries(seriesName, null));
        }

        /// <summary>
        /// Tells whether or not the ZoomPlot Feature is supported for a particular chart.
        /// </summary>
        public bool SupportsZoomPlot()
        {
            // Asks the model directly on the calling thread.
            return _chart.SupportsZoomPlot();
        }

        /// <summary>
        /// Copies the drawing tool, so that it can be creates to select again.
        /// </summary>
        public Task AddParallelDrawingToolAsync(SeriesProxy series)
        {
            // The series name is captured before scheduling. The chart copies the drawing tool by
            // that name and is marked dirty.
            var name = series.Name;
            return ChartDirtyActionOnModelThread(() => _chart.CopyDrawingTool(name));
        }

        /// <summary>
        /// Sets this chart to be active in the native FDSCHART chart object.
        /// </summary>
        public Task CopyAsActiveChartAsync()
        {
            // Runs on the model thread and leaves the chart clean.
            return NonChartDirtyActionOnModelThread(() => _chart.CopyAsActiveChart());
        }

        /// <summary>
        /// Executes an arbitrary code on the model thread that invokes a method from a derived classes, setting the lowest ancestor
        /// chart dirty on success.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(Action actionToExecute)
        {
            // The dirty-mark callback passed to the helper is always the same: SetChartDirty on
            // the wrapped chart.
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                actionToExecute,
                () => _chart.SetChartDirty());
        }

        /// <summary>
        /// Executes an arbitrary Function on the model thread that invokes a method from a derived classes, setting the lowest ancestor
        /// chart dirty on success.
        /// </summary>
        protected Task<T> ChartDirtyActionOnModelThread<T>(Func<T> funcToExecute)
        {
            // The generic form returns the function's result through the task. Add-plot and
            // zoom-plot use it to get the new model plot.
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                funcToExecute,
                () => _chart.SetChartDirty());
        }

        /// <summary>
        /// Executes an arbitrary Function on the model thread that invokes a method from a derived classes, setting the lowest ancestor
        /// chart dirty on success.
        /// </summary>
        protected Task ChartDirtyActionOnOperation(Action actionToExecute, OperationBehavior behavior, string operName)
        {
            // Same as the model-thread helper but scheduled as a named operation with the given
            // behavior. Graph-all mode uses it.
            return ProxyHelper.ScheduleOperationDirtyingChartAction(Coordinator,
                actionToExecute,
                () => _chart.SetChartDirty(),
                behavior, operName);
        }
    }
}
