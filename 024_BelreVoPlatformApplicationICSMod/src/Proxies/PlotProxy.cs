/*
 * Wraps an ICS_Plot model object for the UI side. The constructor binds proxy properties to plot
 * properties, turns the plot's series into SeriesProxy items, and derives the series-group and
 * relative-benchmark collections from the model. Getters read the bound values. Every change is
 * sent through the Coordinator, either on the model thread or as a named long-running operation,
 * and the chart-dirtying variants pair the mutation with _plot.SetChartDirty. Results produced on
 * the model side (new series, annotation menu sets, benchmark clones) are handed back to the UI
 * thread through ScheduleOnUI or ContinueOnUI before proxies are built or collections are reset.
 * The relative-benchmark and data-mode setters attempt usage logging first and catch any logging
 * exception, so the change itself still proceeds.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Logging;
using static BelreVo.Platform.Application.ICS.Model.Logging.UsageLogging;
using BelreVo.Platform.Application.ICS.Model.Services;
using SeriesBehavior = BelreVo.Platform.Application.ICS.General.ChartTypeBehavior.SeriesBehavior;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Many members are read-only views over bindings. Only the Async methods and
    /// SetTitleColorsAsync change the underlying plot, and the scheduling they do decides which
    /// thread touches _plot.
    /// </summary>
    public class PlotProxy : ModelProxy
    {
        /// <summary>
        /// Mirrors the plot's Series collection, creating one proxy per model series through
        /// proxyFactory.GetSeriesProxy.
        /// </summary>
        private readonly TransformedCollectionProperty<ICS_Series, SeriesProxy> _series;
        /// <summary>
        /// Not bound to the model; RebuildSeriesGroupCollection refills it from the SeriesGroup
        /// values of the proxies in Series.
        /// </summary>
        private readonly ObservableCollectionProperty<SeriesGroupProxy> _seriesGroups;
        private readonly ICS_Plot _plot;
        private readonly BoundProperty<bool> _isTickMode;
        private readonly BoundProperty<bool> _isIntradayMode;
        private readonly BoundProperty<int> _plotNumber;
        private readonly BoundProperty<PlotBehavior> _chartTypeOptions;
        private readonly BoundProperty<bool> _isHidden;
        private readonly BoundProperty<string> _homeExchange;
        /// <summary>
        /// Holds a set that is replaced wholesale by SyncAnnotationMenuInfoAsync and
        /// OnAnnotationMenuInfoChanged rather than edited in place.
        /// </summary>
        private readonly ObservableProperty<HashSet<int>> _annotationMenuInfo;
        private readonly BoundProperty<string> _relativeBenchmark;
        private readonly BoundProperty<PlotDataModeInfo> _dataMode;
        /// <summary>
        /// Relays _dataMode.ValueChanged with this proxy as sender, so subscribers see the proxy
        /// rather than the binding.
        /// </summary>
        private readonly WeakAwareEvent<ValueChangedEventArgs<PlotDataModeInfo>> _dataModeChanged;
        private readonly BoundProperty<PlotTitleColors> _titleColors;
        private readonly BoundProperty<bool> _axisCrosshairLabelsEnabled;

        /// <summary>
        /// The order of statements matters in places: each field is bound before the handler or
        /// scheduled call that reads it is set up.
        /// </summary>
        public PlotProxy(ICS_Plot plot, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(plot, coordinator, proxyFactory)
        {
            _plot = plot;

            // The three-argument form maps the proxy's own property name to the plot's property
            // name, which need not be the same string.
            _plotNumber = BindProperty<int>(PlotNumberPropertyName, plot, ICS_Plot.PlotNumberPropertyName);

            // _plotNumberChanged is set by a field initializer, which runs before this constructor
            // body, so the relay always has a target.
            _plotNumber.ValueChanged += (s, e) => _plotNumberChanged.Invoke(this, e);

            // The series collection is transformed, not just bound, so each ICS_Series item
            // surfaces as a SeriesProxy.
            _series = TransformCollection<ICS_Series, SeriesProxy>(SeriesPropertyName, plot, proxyFactory.GetSeriesProxy, ICS_Plot.SeriesPropertyName);

            _axisCrosshairLabelsEnabled = BindProperty<bool>(AxisCrosshairLabelsEnabledPropertyName, plot, ICS_Plot.AxisCrosshairLabelsEnabledPropertyName);

            _seriesGroups = CreateCollection<SeriesGroupProxy>(SeriesGroupsPropertyName);

            // These two-argument BindProperty calls pass only the plot's property name and the
            // plot itself.
            _isIntradayMode = BindProperty<bool>(ICS_Plot.IsIntradayModePropertyName, _plot);
            _isTickMode = BindProperty<bool>(ICS_Plot.IsTickModePropertyName, _plot);
            // Bound through a string literal, unlike its neighbours, which use ICS_Plot constants.
            _chartTypeOptions = BindProperty<PlotBehavior>("ChartTypeBehavior", _plot);
            _titleColors = BindProperty<PlotTitleColors>(ICS_Plot.TitleColorsPropertyName, _plot);

            // Starts as an empty set and stays empty until the model-side read in
            // SyncAnnotationMenuInfoAsync reaches the UI thread.
            _annotationMenuInfo = CreateProperty<HashSet<int>>(AnnotationMenuInfoPropertyName, new HashSet<int>());

            _relativeBenchmark = BindProperty<string>(ICS_Plot.RelativeBenchmarkPropertyName, _plot);
            _isHidden = BindProperty<bool>(ICS_Plot.IsHiddenPropertyName, _plot);

            // Both subscriptions trigger the same rebuild: the first when series are added or
            // removed, the second when an existing series moves to another group without the
            // collection changing.
            _series.CollectionChanged += OnSeriesChanged;
            _series.RegisterItemPropertyChangedHandler(SeriesProxy.SeriesGroupPropertyName, OnSeriesGroupChanged);

            _dataMode = BindProperty<PlotDataModeInfo>(DataModePropertyName, plot, ICS_Plot.DataModeInfoPropertyName);

            _homeExchange = BindProperty<string>(ICS_Plot.HomeExchangePropertyName, _plot);

            // Runs asynchronously, so AnnotationMenuInfo may still be the empty set when the
            // constructor returns.
            SyncAnnotationMenuInfoAsync();

            // Created just before the relay is attached, so a forwarded change always finds the
            // event object.
            _dataModeChanged = new WeakAwareEvent<ValueChangedEventArgs<PlotDataModeInfo>>();
            _dataMode.ValueChanged += (s, e) => _dataModeChanged.Invoke(this, e);

            // Any benchmark change raised by the plot refreshes the RelativeBenchmarks collection.
            _plot.RelativeBenchmarkChanged += OnRelativeBenchmarkChanged;
            _relativeBenchmarks = CreateCollection<BenchmarkIdentifierInfo>(RelativeBenchmarksPropertyName);

            // Scheduled on the model thread because OnRecomputeBenchmarksNeeded asserts model
            // access; until it runs, RelativeBenchmarks holds whatever CreateCollection started
            // with.
            Coordinator.ScheduleOnModel(OnRecomputeBenchmarksNeeded);
        }

        public NotifyingReadOnlyObservableCollection<SeriesProxy> Series
        {
            get { return _series.Value; }
        }

        public NotifyingReadOnlyObservableCollection<SeriesGroupProxy> SeriesGroups
        {
            get { return _seriesGroups.Value; }

        }
        public string PlotName
        {
            get { return _plot.Name; }
        }

        public bool IsTickMode
        {
            get { return _isTickMode.Value; }
        }

        public bool IsIntradayMode
        {
            get { return _isIntradayMode.Value; }
        }

        public int PlotNumber
        {
            get { return _plotNumber.Value; }
        }

        /// <summary>
        /// Reads the style attributes on the model thread and hands the list back as a task result.
        /// </summary>
        public Task<IList<string>> GetPlotStylsetAttributesAsync()
        {
            return Coordinator.ScheduleOnModel(() => _plot.ObjectAttributes.GetStyleAttributes());
        }

        /// <summary>
        /// Subscriptions go into the weak-aware event that the constructor relays _plotNumber
        /// changes into.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs<int>> PlotNumberChanged
        {
            add
            {
                _plotNumberChanged.Add(value);
            }
            remove
            {
                _plotNumberChanged.Remove(value);
            }
        }

        public PlotBehavior ChartTypeBehavior
        {
            get { return _chartTypeOptions.Value; }
        }

        /// <summary>
        /// The assignment is wrapped in parentheses so the lambda is a plain action. The proxy's
        /// own ChartTypeBehavior value comes only from the binding, not from this call.
        /// </summary>
        public Task SetChartTypeOptionsAsync(PlotBehavior newBehavior)
        {
            return ChartDirtyActionOnModelThread(() => (_plot.ChartTypeBehavior = newBehavior));
        }

        /// <summary>
        /// SeriesDefinitionDefault is assigned to _plot on the calling thread, straight away. Only
        /// the update to chartTypeDefCollection for this plot number is scheduled on the model
        /// thread, followed by marking the chart dirty.
        /// </summary>
        public Task UpdateSeriesDefinitionDefault(ChartTypeDefinitionCollection chartTypeDefCollection, string key, SeriesBehavior seriesChartTypeOptions)
        {
            // The new definition carries the given behavior and an empty list of further
            // behaviors.
            var seriesDef = new SeriesDefinition(seriesChartTypeOptions, new List<SeriesBehavior>());

            _plot.SeriesDefinitionDefault = seriesDef;

            return ChartDirtyActionOnModelThread(() =>
                chartTypeDefCollection.UpdateSpecificPlotsSeriesChartTypeOptionsDefaults(key, _plot.PlotNumber, seriesDef));
        }

        public bool IsHidden
        {
            get { return _isHidden.Value; }
        }

        public string HomeExchange
        {
            get { return _homeExchange.Value; }
        }

        public HashSet<int> AnnotationMenuInfo
        {
            get { return _annotationMenuInfo.Value; }
            private set
            {
                _annotationMenuInfo.Value = value;
            }
        }

        public string RelativeBenchmark
        {
            get { return _relativeBenchmark.Value; }
        }

        public PlotTitleColors TitleColors
        {
            get { return _titleColors.Value; }
        }

        /// <summary>
        /// Returns nothing, so callers cannot await the change. It uses the base-class non-dirtying
        /// helper rather than this class's chart-dirty helpers.
        /// </summary>
        public void SetTitleColorsAsync(PlotTitleColors titleColors)
        {
            NonChartDirtyActionOnModelThread(() =>
                _plot.TitleColors = titleColors);
        }

        public PlotDataModeInfo DataMode
        {
            get { return _dataMode.Value; }
        }

        public bool AxisCrosshairLabelsEnabled
        {
            get { return _axisCrosshairLabelsEnabled.Value; }
        }

        public event EventHandler<ValueChangedEventArgs<PlotDataModeInfo>> DataModeChanged
        {
            add
            {
                _dataModeChanged.Add(value);
            }
            remove
            {
                _dataModeChanged.Remove(value);
            }
        }

        public bool CanBeModifiedByUser
        {
            get { return _plot.CanBeModifiedByUser; }
        }

        /// <summary>
        /// Set at declaration so the constructor's relay lambda can reach it.
        /// </summary>
        private readonly WeakAwareEvent<ValueChangedEventArgs<int>> _plotNumberChanged = new WeakAwareEvent<ValueChangedEventArgs<int>>();

        private WeakAwareEvent<ValueChangedEventArgs<string>> _nameChanged = new WeakAwareEvent<ValueChangedEventArgs<string>>();

        /// <summary>
        /// Property names on the proxy side. The constructor pairs some of them with the matching
        /// ICS_Plot names where the two sides are bound.
        /// </summary>
        public static readonly string SeriesPropertyName = "Series";
        public static readonly string SeriesGroupsPropertyName = "SeriesGroups";

        public static readonly string AnnotationMenuInfoPropertyName = "AnnotationMenuInfo";

        public static readonly string DataModePropertyName = "DataMode";

        public static readonly string PlotNumberPropertyName = "PlotNumber";

        public static readonly string AxisCrosshairLabelsEnabledPropertyName = "AxisCrosshairLabelsEnabled";

        #region RelativeBenchmarks (as Collection of BenchmarkIdentifierInfo)
        // Note: RelativeBenchmark (as string) is handled by SetRelativeBenchmarksAsync
        private const string RelativeBenchmarksPropertyName = "RelativeBenchmarks";
        private readonly ObservableCollectionProperty<BenchmarkIdentifierInfo> _relativeBenchmarks;
        /// <summary>
        /// A UI-side snapshot of the plot's benchmarks, refreshed as a whole on each recompute.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<BenchmarkIdentifierInfo> RelativeBenchmarks
        {
            get { return _relativeBenchmarks.Value; }
        }

        /// <summary>
        /// Raised by the plot. Since OnRecomputeBenchmarksNeeded checks model access, this handler
        /// expects to be called on the model thread.
        /// </summary>
        private void OnRelativeBenchmarkChanged(object sender, RelativeBenchmarkChangedEventArgs e)
        {
            OnRecomputeBenchmarksNeeded();
        }

        /// <summary>
        /// Clones each benchmark and collects the clones with ToArray on the model thread. The
        /// UI-thread Reset then works from that array instead of enumerating the plot's live list.
        /// </summary>
        private void OnRecomputeBenchmarksNeeded()
        {
            Coordinator.VerifyModelAccess();
            var benchmarks = _plot.RelativeBenchmarks.Benchmarks.Select(b => b.Clone()).ToArray();
            Coordinator.ScheduleOnUI(() =>
            {
                _relativeBenchmarks.Reset(benchmarks);
            });
        }
        #endregion

        #region SetRelativeBenchmark
        /// <summary>
        /// Logs at most one benchmark: the first entry in the new list that the comparer finds
        /// absent from the current list. Example: current {A, B} and new {A, C} logs C; new {A}
        /// logs nothing, because removals are not logged.
        /// </summary>
        public Task SetRelativeBenchmarksAsync(List<BenchmarkIdentifierInfo> benchmarks)
        {
            try
            {
                var existingBenchmarks = _plot.RelativeBenchmarks.Benchmarks;
                var addedBenchmark = benchmarks.Except(existingBenchmarks, new BenchmarkIdentifierInfoComparer()).FirstOrDefault();
                if (addedBenchmark != null)
                {
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetRelativeBenchmark",
                        () => new
                        {
                            IsDynamic = addedBenchmark.IsDynamic,
                            DynamicID = addedBenchmark.IsDynamic ? addedBenchmark.DynamicID : "",
                            ResolvedIDs = addedBenchmark.IsResolved ? addedBenchmark.ResolvedIDs.ToArray() : new string[0],
                            GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                            PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                        });
                }
            }
            catch (Exception ex)
            {
                // A failure while building or writing the log entry is recorded and swallowed, so
                // the benchmarks are still set.
                LogUsageUtilities.LogLoggingException(LoggingConstants.UsageLogging, ex, "SetRelativeBenchmark");
            }
            // Runs as a long-running, state-volatile operation. The dirty-marking helper then
            // calls _plot.SetChartDirty once the action is done.
            return ChartDirtyActionOnOperation(() =>
            {
                // The single-string RelativeBenchmark is captured before SetBenchmarks so the two
                // values can be compared afterwards.
                var originalRelativeBenchmarkValue = _plot.RelativeBenchmark;
                _plot.SetBenchmarks(benchmarks);

                // If the plot specific benchmark changed, then need to redownload the entire chart.
                if (originalRelativeBenchmarkValue != _plot.RelativeBenchmark)
                {
                    // The parent is updated only when that string changed. Changing other entries
                    // in the list alone does not trigger a full update.
                    _plot.Parent.Update(null);
                }
            }, OperationBehavior.LongRunning | OperationBehavior.StateVolatile, "Setting Relative Benchmark");
        }
        #endregion

        #region SeriesGroups

        /// <summary>
        /// Any add, remove or reset of Series rebuilds the group list from scratch.
        /// </summary>
        private void OnSeriesChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            RebuildSeriesGroupCollection();
        }

        private void OnSeriesGroupChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            RebuildSeriesGroupCollection();
        }

        /// <summary>
        /// GroupBy keeps the order in which each group key first appears, and series with no group
        /// are dropped. Example: series in groups [g1, none, g1, g2] give SeriesGroups [g1, g2].
        /// </summary>
        private void RebuildSeriesGroupCollection()
        {
            _seriesGroups.Reset(Series.GroupBy(s => s.SeriesGroup).Where(g => g.Key != null).Select(g => g.Key));
        }

        #endregion SeriesGroups

        #region DataMode

        /// <summary>
        /// The null check runs before anything is logged or scheduled. The contract then refuses a
        /// change of DataModeSelection when the behavior cannot change data mode, while still
        /// allowing other changes such as index or relative info.
        /// </summary>
        public Task SetDataModeAsync(PlotDataModeInfo dataMode)
        {
            if (dataMode == null)
            {
                throw new ArgumentNullException("dataMode");
            }

            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeDataMode || dataMode.DataModeSelection == DataMode.DataModeSelection);

            // Shared by the two delegates below: the operation sets it and the completion delegate
            // reads it to decide whether to mark the chart dirty.
            var setChartDirty = false;

            try
            {
                // Each of the three checks below can log its own event, so one call may write up
                // to three usage entries. All comparisons are made against the plot's current
                // DataModeInfo.
                if (!_plot.DataModeInfo.Equals(dataMode))
                {
                    if (!_plot.DataModeInfo.IndexInfo.Equals(dataMode.IndexInfo))
                    {
                        LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PlotIndexDataModeChanged",
                            () => new
                            {
                                NewIndexType = dataMode.IndexInfo.ValueType.ToString(),
                                NewIndexBase = dataMode.IndexInfo.Value,
                                NewIndex = dataMode.IndexInfo.CustomTicker,
                                GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                                ContextStartDate = dataMode.IndexInfo.GetContextStartDate().ToString(),
                                PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                            });
                    }
                    if (!_plot.DataModeInfo.RelativeInfo.Equals(dataMode.RelativeInfo))
                    {
                        LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PlotRelativeDataModeChanged",
                            () => new
                            {
                                NewRelativeType = dataMode.RelativeInfo.ValueType.ToString(),
                                ContextStartDate = dataMode.IndexInfo.GetContextStartDate().ToString(),
                                NewRelative = dataMode.RelativeInfo.CustomTicker,
                                GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                                PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                            });
                    }
                    if (_plot.DataModeInfo.DataModeSelection != dataMode.DataModeSelection)
                    {
                        LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "PlotDataModeChanged",
                            () => new
                            {
                                OldDataModeSelection = _plot.DataModeInfo.DataModeSelection.ToString(),
                                OldDataMode = _plot.EffectiveDataMode.ToString(),
                                NewDataMode = dataMode.DataModeSelection.ToString(),
                                GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                                PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                            });
                    }
                }
            }
            catch (Exception ex)
            {
                // Logging failures are swallowed so the data mode is still applied.
                LogUsageUtilities.LogLoggingException(LoggingConstants.UsageLogging, ex, "PlotDataModeChanged");
            }

            // Calls ProxyHelper directly, instead of ChartDirtyActionOnOperation, because the
            // dirtying step here is conditional.
            return ProxyHelper.ScheduleOperationDirtyingChartAction(Coordinator,
               () =>
               {
                   var oldDataModeInfo = _plot.DataModeInfo;
                   // Re-checks equality inside the operation because the plot's state may have
                   // changed since the logging comparisons. If the value is equal, nothing
                   // happens.
                   if (!oldDataModeInfo.Equals(dataMode))
                   {
                       _plot.SetDataMode(dataMode, false);

                       // Only a change beyond RelativeInfo dirties the chart. Example: if only the
                       // relative ticker changes, SetDataMode and Update still run, but
                       // SetChartDirty is skipped.
                       if (!oldDataModeInfo.EqualsIgnoringRelativeInfo(dataMode))
                       {
                           setChartDirty = true;
                       }

                       // The parent is updated on every real change, whether or not the chart is
                       // then marked dirty.
                       _plot.Parent.Update(null);
                   }
               },
               () =>
               {
                  if (setChartDirty)
                  {
                      _plot.SetChartDirty();
                  }
               },
               OperationBehavior.LongRunning | OperationBehavior.StateVolatile,
               "Setting Data Mode");
        }

        #endregion DataMode

        #region Adding and Removing Series

        /// <summary>
        /// Defaults the new series to span from the chart's start date to the chart's end date.
        /// </summary>
        public Task<ModelProxy> AddSeriesAsync(string seriesId)
        {
            return AddSeriesAsync(seriesId, new ContextRelativeDate(ContextRelativeDateEnum.ChartStartDate, null), new ContextRelativeDate(ContextRelativeDateEnum.ChartEndDate, null));
        }

        /// <summary>
        /// Checks that the chart allows adding series, that this plot allows it, and that the
        /// plot's supported series accept the given id.
        /// </summary>
        public Task<ModelProxy> AddSeriesAsync(string seriesId, ContextRelativeDate seriesStartDate, ContextRelativeDate seriesEndDate)
        {
            if (null == seriesId) throw new ArgumentNullException("seriesId");
            Contract.Requires(null != seriesStartDate);
            Contract.Requires(null != seriesEndDate);

            ChartTypeContract.Requires(_plot.ChartParent.ChartTypeBehavior.CanAddSeries);
            ChartTypeContract.Requires(ChartTypeBehavior.CanAddSeries);
            ChartTypeContract.Requires(ChartTypeBehavior.SupportedSeries.IsValidSeriesId(seriesId));

            var seriesTask = AddSeriesAsyncImpl(seriesId, seriesStartDate, seriesEndDate);

            return seriesTask;
        }

        /// <summary>
        /// Goes straight to AddSeriesAsyncImpl with a fixed id, so none of the ChartTypeContract
        /// checks in AddSeriesAsync apply.
        /// </summary>
        public Task<ModelProxy> AddYieldCurveSeriesAsync(ContextRelativeDate curveDate)
        {
            // Default end date is to set the end element of the series to be the latest date as plotted.
            return AddSeriesAsyncImpl("Yield Curve", curveDate, new ContextRelativeDate(ContextRelativeDateEnum.ChartEndDate, null));
        }

        /// <summary>
        /// The model action returns either the new series or its group. The UI continuation turns
        /// that into the matching proxy and, through Then, waits for EnsureInitializedAsync, so the
        /// returned task completes with a ready proxy.
        /// </summary>
        protected Task<ModelProxy> AddSeriesAsyncImpl(string seriesId, ContextRelativeDate seriesStartDate, ContextRelativeDate seriesEndDate)
        {
            var task = ChartDirtyActionOnOperation(() =>
                {
                    ModelObject rc = null;
                    _plot.AddSeries(seriesId);
                    // Treats the last series in the primary list as the one just added.
                    var series = _plot.GetPrimarySeriesList().Last();
                    if (series.SeriesGroup != null)
                    {
                        rc = series.SeriesGroup;
                    }
                    else
                    {
                        rc = series;
                    }
                    // Equivalent to checking that the new series has no group: a lone series gets
                    // the dates, otherwise every series in its group does.
                    if (series == rc)
                    {
                        series.SetStartDate(seriesStartDate);
                        series.SetEndDate(seriesEndDate);
                    }
                    else
                    {
                        foreach (var s in ((ICS_SeriesGroup)rc).Series)
                        {
                            s.SetStartDate(seriesStartDate);
                            s.SetEndDate(seriesEndDate);
                        }
                    }
                    // The chart update runs after the dates are set, so it sees the final range.
                    _plot.ChartParent.Update();

                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,"DefaultSeriesAdded",
                        () => new
                            {
                                Series = seriesId,
                                Ticker = series.GetYDataFqlForDecorating(),
                                GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                                PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                            });
                    return rc;
                }, OperationBehavior.LongRunning | OperationBehavior.StateVolatile, "Add Series");

            // Runs only if the operation completed successfully. A faulted or cancelled add builds
            // no proxy.
            return Coordinator.ContinueOnUI<ModelObject, ModelProxy>(task, obj =>
                {
                    if (obj is ICS_SeriesGroup)
                    {
                        return ProxyFactory.GetSeriesGroupProxy((ICS_SeriesGroup)obj);
                    }
                    else
                    {
                        return ProxyFactory.GetSeriesProxy((ICS_Series)obj);
                    }
                }, TaskContinuationOptions.OnlyOnRanToCompletion).Then(p => p.EnsureInitializedAsync());
        }

        /// <summary>
        /// The name is read from the proxy on the calling thread, and removal then happens by name
        /// on the model thread.
        /// </summary>
        public Task DeleteSeriesAsync(SeriesProxy series)
        {
            if (series == null)
            {
                throw new ArgumentNullException("series");
            }

            ChartTypeContract.Requires(series.ChartTypeBehavior.CanBeRemoved);

            var seriesName = series.Name;

            return ChartDirtyActionOnModelThread(() =>
            {
                // Differs from DeleteSeriesGroupAsync only in the last argument passed to
                // RemoveSeries.
                _plot.ChartParent.RemoveSeries(seriesName, true, false);
            });
        }

        public Task DeleteSeriesGroupAsync(SeriesGroupProxy seriesGroup)
        {
            if (seriesGroup == null)
            {
                throw new ArgumentNullException("seriesGroup");
            }

            // The group is identified through its first series, whose name is passed to
            // RemoveSeries. First() throws if the group has no series.
            var firstSeriesInGroup = seriesGroup.Series.First();
            ChartTypeContract.Requires(firstSeriesInGroup.ChartTypeBehavior.CanBeRemoved);

            var seriesName = firstSeriesInGroup.Name;

            return ChartDirtyActionOnModelThread(() =>
            {
                _plot.ChartParent.RemoveSeries(seriesName, true, true);
            });
        }
        #endregion Adding and Removing Series

        #region Adding and Removing Series

        /// <summary>
        /// Resolves the id against seriesLibrary. An id that maps to a group of more than one
        /// series is rejected, a single-series group is allowed, and an unknown id falls back to
        /// DefaultSeriesBehavior. The resolved behavior is then passed to the SeriesInfo overload.
        /// </summary>
        public Task<SeriesProxy> ReplaceSeriesAsync(SeriesProxy series, string seriesId, IEnumerable<string> attributes, ISeriesLibrary seriesLibrary)
        {
            if (series == null)
            {
                throw new ArgumentNullException("series");
            }
            if (seriesId == null)
            {
                throw new ArgumentNullException("seriesId");
            }
            if (attributes == null)
            {
                throw new ArgumentNullException("attributes");
            }

            ChartTypeContract.Requires(series.ChartTypeBehavior.CanBeReplaced);
            ChartTypeContract.Requires(series.ChartTypeBehavior.AllowableReplacements.IsValidSeriesId(seriesId));

            SeriesBehaviorGroup behaviorGroup;
            if (seriesLibrary.TryGetSeriesGroup(seriesId, out behaviorGroup) && behaviorGroup.Series.Count() > 1)
            {
                throw new InvalidOperationException("Cannot replace a series with a series group");
            }

            ChartBasicObjects.Series.SeriesBehavior behavior = null;
            if (!seriesLibrary.TryGetSeries(seriesId, out behavior))
            {
                behavior = seriesLibrary.DefaultSeriesBehavior;
            }

            // Marks the chart dirty right away on the calling thread, before the replacement is
            // scheduled. The overload marks it again after its model action.
            _plot.SetChartDirty();

            return ReplaceSeriesAsync(series, new SeriesInfo(behavior), attributes);
        }

        /// <summary>
        /// The returned task yields the proxy for the replacement series once
        /// EnsureInitializedAsync has finished.
        /// </summary>
        public Task<SeriesProxy> ReplaceSeriesAsync(SeriesProxy toReplace, SeriesInfo info, IEnumerable<string> attrs)
        {
            if (toReplace == null)
            {
                throw new ArgumentNullException("toReplace");
            }
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            if (attrs == null)
            {
                throw new ArgumentNullException("attrs");
            }

            ChartTypeContract.Requires(toReplace.ChartTypeBehavior.CanBeReplaced);

            // The attributes are copied into an array on the calling thread, so a lazy sequence is
            // enumerated once, before the model thread uses it.
            var attrArray = attrs.ToArray();
            var rawSeries = (ICS_Series) toReplace.Model;

            var task = ChartDirtyActionOnModelThread(() =>
            {
                // The old position is recorded so that the replacement can be read back from the
                // same index after ReplaceSeries.
                var index = _plot.Series.IndexOf(rawSeries);

                _plot.ReplaceSeries(rawSeries, info, attrArray);

                // Added this to deal with volume blow out errors that can occur until we
                // determine better logic for performing series validation when changing chart type
                var plot = _plot as ICS_VolumePlot;
                if (plot != null)
                {
                    plot.HandleOutliers();
                }

                var chart = _plot.ChartParent;
                // The chart is updated before the drawings are refreshed, so drawings are laid out
                // against the replaced series.
                chart.Update();
                chart.GetDrawingToolsManager().UpdateDrawings();
                var newSeries = _plot.Series[index];

                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "ReplaceSeries",
                    ()=> new
                    {
                        FromSeriesType = rawSeries.SeriesBehavior.Id,
                        ToSeriesType = newSeries.SeriesBehavior.Id,
                        GuiFilePath = _plot.ChartParent.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        PhoenixKey = _plot.ChartParent.ChartTypeBehaviorKey
                    });

                return newSeries;
            });

            // The continuation runs only after a successful replacement and casts the factory
            // result to SeriesProxy before initializing it.
            return Coordinator.ContinueOnUI(task, s => (SeriesProxy) ProxyFactory.GetSeriesProxy(s),
                TaskContinuationOptions.OnlyOnRanToCompletion).Then(s => s.EnsureInitializedAsync());
        }
        #endregion Adding and Removing Series

        /// <summary>
        /// Returns nothing even though it works asynchronously: the plot is read on the model
        /// thread, and the resulting set is assigned on the UI thread.
        /// </summary>
        private void SyncAnnotationMenuInfoAsync()
        {
            Coordinator.ScheduleOnModel(() =>
            {
                var info = _plot.GetAnnotationMenuInfo();

                Coordinator.ScheduleOnUI(() => AnnotationMenuInfo = info);
            });
        }

        /// <summary>
        /// Works on a copy and assigns it back, so the stored set is replaced rather than edited in
        /// place. Adding an index already present, or removing one that is absent, leaves the
        /// contents unchanged. Any operation other than Add or Remove throws.
        /// </summary>
        internal void OnAnnotationMenuInfoChanged(AnnotationMenuChangedArgs args)
        {
            var set = new HashSet<int>(AnnotationMenuInfo);

            if (args.Op == AnnotationMenuChangedArgs.Operation.Add)
            {
                set.Add(args.SelectedAnnot);
            }
            else if (args.Op == AnnotationMenuChangedArgs.Operation.Remove)
            {
                set.Remove(args.SelectedAnnot);
            }
            else
            {
                throw new InvalidOperationException("Unexpected operation peformed on the plots annotation menu info structure");
            }

            AnnotationMenuInfo = set;
        }

        /// <summary>
        /// Runs the action on the model thread and pairs it with _plot.SetChartDirty through
        /// ProxyHelper. The generic overload below also passes on the action's result.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(Action actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(
                Coordinator,
                actionToExecute,
                () => _plot.SetChartDirty());
        }

        protected Task<T> ChartDirtyActionOnModelThread<T>(Func<T> actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                actionToExecute, () => _plot.SetChartDirty());
        }

        /// <summary>
        /// The operation variants also pass an OperationBehavior and a display name, which
        /// ProxyHelper uses for the scheduled operation.
        /// </summary>
        protected Task<T> ChartDirtyActionOnOperation<T>(Func<T> funcToExecute, OperationBehavior behavior, string operName)
        {
            return ProxyHelper.ScheduleOperationDirtyingChartAction(Coordinator, funcToExecute,
                () => _plot.SetChartDirty(), behavior, operName);
        }

        protected Task ChartDirtyActionOnOperation(Action actionToExecute, OperationBehavior behavior, string operName)
        {
            return ProxyHelper.ScheduleOperationDirtyingChartAction(Coordinator, actionToExecute,
                () => _plot.SetChartDirty(), behavior, operName);
        }
    }
}
