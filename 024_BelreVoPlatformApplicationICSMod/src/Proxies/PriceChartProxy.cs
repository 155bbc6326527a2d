/*
 * Presents a price chart model to the UI as bound properties: currency, identifier states, data
 * mode, PCM plot and comparison benchmarks. UI requests become actions that run on the model side
 * and mark the chart dirty. The constructor binds the properties and subscribes to two IDManager
 * events, both of which rebuild the benchmark list. It also schedules one initial rebuild, and
 * once EnsureInitializedAsync completes successfully it attaches handlers that call UpdateAsync
 * when the currency or an identifier state changes. Benchmark lists are read with model access and
 * published to the UI collection only when every entry is resolved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Logging;
using static BelreVo.Platform.Application.ICS.Model.Logging.UsageLogging;
using ChartTypeContract = BelreVo.Platform.Application.ICS.General.ChartTypeBehavior.ChartTypeContract;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public sealed class PriceChartProxy : ChartProxy
    {
        private readonly ICS_PriceChart _priceChart;
        private readonly BoundProperty<bool> _supportsCurrency;
        private readonly TransformedProperty<ICS_Plot, PlotProxy> _pcmPlot;
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
        private readonly BoundProperty<string> _primaryActiveIdentifier;
        private readonly BoundProperty<DataMode> _dataMode;
        /// <summary>
        /// Resolved Currency for the chart. For example: USD, EUR - or underlying currency if the chart is in DEF / LOC / BASE etc.
        /// </summary>
        private readonly TransformedProperty<ChartCurrencyResolver, string> _currency;

        public PriceChartProxy(ICS_PriceChart chart, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(chart, coordinator, proxyFactory)
        {
            _priceChart = chart;
            // The resolver object is reduced to its DisplayCurrency string, so consumers of
            // Currency see only the text.
            _currency = TransformProperty<ChartCurrencyResolver, string>(ICS_Chart.CurrencyPropertyName, _priceChart, curr => curr.DisplayCurrency);
            _primaryIdentifiersState = BindProperty<IdentifiersState>(nameof(_priceChart.PrimaryIdentifiersState), _priceChart);
            _primaryActiveIdentifier = BindProperty<string>(nameof(_priceChart.PrimaryActiveIdentifier), _priceChart);
            _dataMode = BindProperty<DataMode>(ICS_PriceChart.DataModePropertyName, _priceChart);
            // The backing field for this collection is declared in the comparison benchmarks
            // region further down.
            _comparisonBenchmarks = CreateCollection<BenchmarkIdentifierInfo>(ComparisonBenchmarksPropertyName);
            _comparisonIdentifiersState = BindProperty<IdentifiersState>(nameof(_priceChart.ComparisonIdentifiersState), _priceChart);
            // Both IDManager events lead to the same rebuild, so a ticker change and a
            // benchmark-selection change refresh ComparisonBenchmarks in the same way.
            _priceChart.IDManager.ComparisonTickersChanged += (s, e) =>
            {
                OnRecomputeBenchmarksNeeded();
            };
            _priceChart.IDManager.BenchmarkSelectionModified += (s, e) =>
            {
                OnRecomputeBenchmarksNeeded();
            };
            _supportsCurrency = BindProperty<bool>(nameof(_priceChart.SupportsCurrency), _priceChart);
            // A null model plot maps to a null proxy instead of being passed to the proxy factory.
            _pcmPlot = TransformProperty<ICS_Plot, PlotProxy>(nameof(_priceChart.PcmPlot), _priceChart, plot => plot == null ? null : proxyFactory.GetPlotProxy(plot));

            // OnRecomputeBenchmarksNeeded calls VerifyModelAccess, so the initial fill has to be
            // scheduled on the model rather than called directly from the constructor.
            Coordinator.ScheduleOnModel(() =>
            {
                OnRecomputeBenchmarksNeeded();
            });

            // Hook up UpdateChartAsyc event that is fired when a certain properties are modfied.
            coordinator.ContinueOnUI(EnsureInitializedAsync(), OnInitialization, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// This runs only if EnsureInitializedAsync ran to completion. If initialization faults or
        /// is cancelled, the update handlers are never attached and changes no longer trigger
        /// UpdateAsync.
        /// </summary>
        private void OnInitialization()
        {
            HookUpUpdateOnChangeEvents();
        }

        private void HookUpUpdateOnChangeEvents()
        {
            _currency.ValueChanged += UpdateChart;
            _primaryIdentifiersState.ValueChanged += IdentifiersStateChangedUpdateChart;
            _comparisonIdentifiersState.ValueChanged += IdentifiersStateChangedUpdateChart;
        }

        public Task<IList<string>> AbsoluteDatesFromRelativeAsync(IList<string> relDates)
        {
            return Coordinator.ScheduleOnModel(() => _priceChart.AbsoluteDatesFromRelative(relDates));
        }

        #region Update Chart Helper

        /// <summary>
        /// The method is generic so it can subscribe to ValueChanged events of any value type. It
        /// ignores the arguments and always requests an update.
        /// </summary>
        private void UpdateChart<T>(object sender, ValueChangedEventArgs<T> args)
        {
            UpdateAsync();
        }

        /// <summary>
        /// Changes that carry no new information are filtered out. Old null and new X triggers an
        /// update. Old X and an equal new X does nothing. A null new value does nothing. Because of
        /// the "as" casts, any T other than IdentifiersState also yields null and returns early.
        /// </summary>
        private void IdentifiersStateChangedUpdateChart<T>(object sender, ValueChangedEventArgs<T> args)
        {
            var oldValue = args.OldValue as IdentifiersState;
            var newValue = args.NewValue as IdentifiersState;

            if (newValue == null)
                return;

            if (oldValue != null && oldValue.Equals(newValue))
                return;

            UpdateChart(sender, args);
        }

        #endregion

        #region Currency Related Methods
        public bool SupportsCurrency => _supportsCurrency.Value;
        public PlotProxy PcmPlot => _pcmPlot.Value;

        public override IdentifiersState PrimaryIdentifiersState => _primaryIdentifiersState.Value;
        public string PrimaryActiveIdentifier => _primaryActiveIdentifier.Value;

        public DataMode DataMode => _dataMode.Value;

        /// <summary>
        /// The data mode is compared and set in the first delegate with notification and validity
        /// checks turned off. The second delegate marks the chart dirty only if a change happened.
        /// The captured setChartDirty flag is the only link between them. Example: if the chart is
        /// already in toSet, nothing is set and nothing is dirtied.
        /// </summary>
        public Task SetDataModeAsync(DataMode toSet)
        {
            var setChartDirty = false;
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator, () =>
            {
                if (_priceChart.DataMode != toSet)
                {
                    _priceChart.SetDataMode(toSet, false /*notifyChartDirty*/, false /*checkValidity*/);
                    setChartDirty = true;
                }
            },
            () =>
            {
                if (setChartDirty)
                {
                    _priceChart.SetChartDirty();
                }
            });
        }

        public string Currency => _currency.Value;

        /// <summary>
        /// Set the currency for the chart
        /// <param name="currency">name of the currency</param>
        /// </summary>
        public Task SetCurrencyAsync(CurrencyInfo currency)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeCurrency);
            // Usage is logged only when the requested currency differs from the resolver's current
            // one. If the chart or resolver is null, the right side is null, so any non-null
            // currency is logged.
            if (currency != _priceChart?.CurrencyResolver?.GetCurrencyInfo())
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetChartCurrency", () => new
                {
                    ChartDocumentInfo = _priceChart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                    PriceChartTypeBehavior = _priceChart.ChartTypeBehaviorKey,
                    SetCurrency = currency.Currency,
                });
            }
            // The currency is applied and the chart dirtied even when it equals the current one;
            // the comparison above controls only logging.
            return ChartDirtyActionOnModelThread(() =>
            {
                _priceChart.SetCurrency(currency);
            });
        }
        #endregion

        #region Comparison benchmarks

        /// <summary>
        /// List of comparison benchmarks currently used by the chart.
        /// </summary>
        private const string ComparisonBenchmarksPropertyName = nameof(ComparisonBenchmarks);
        /// <summary>
        /// The proxy owns this collection. Its contents are replaced wholesale through Reset on the
        /// UI rather than edited item by item.
        /// </summary>
        private readonly ObservableCollectionProperty<BenchmarkIdentifierInfo> _comparisonBenchmarks;

        public NotifyingReadOnlyObservableCollection<BenchmarkIdentifierInfo> ComparisonBenchmarks => _comparisonBenchmarks.Value;

        private void OnRecomputeBenchmarksNeeded()
        {
            Coordinator.VerifyModelAccess();

            // The UI receives the Clone() results instead of the instances the IDManager returns.
            var benchmarks = _priceChart.IDManager.GetComparisonBenchmarks().Select(b => b.Clone()).ToArray();

            // If any benchmark is unresolved, nothing is published and the UI keeps its previous
            // list until a later event. An empty list passes All, so it clears the collection.
            if (benchmarks.All(x => x.IsResolved))
            {
                Coordinator.ScheduleOnUI(() => { _comparisonBenchmarks.Reset(benchmarks); });
            }
        }

        /// <summary>
        /// Logging sits in a try block so a logging failure is recorded and the benchmark change
        /// still runs. Only the first addition is logged, using BenchmarkIdentifierInfoComparer.
        /// Example: current [A] and new [A, B] logs B. New [A] or [] logs nothing, so removals are
        /// never logged.
        /// </summary>
        public Task SetCompBenchmarksAsync(List<BenchmarkIdentifierInfo> benchmarks, TickersChangedRemovalType removalType)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeComparisonTickers);
            // Assuming only one benchmark is added at a time.
            // Current comparison benchmarks that have benchmarks.
            try
            {
                var currentCompBenchmarks = _priceChart.IDManager.GetComparisonBenchmarks().ToArray();
                var added = benchmarks.Except(currentCompBenchmarks, new BenchmarkIdentifierInfoComparer()).FirstOrDefault();
                if (added != null)
                {
                    var addedForUsageLogging = added;
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetComparisonBenchmark", () => new
                    {
                        ChartDocumentInfo = _priceChart.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        PriceChartTypeBehavior = _priceChart.ChartTypeBehaviorKey,
                        SetDynamicBenchmark = addedForUsageLogging.IsDynamic,
                        SetBenchmarkDynamicID = addedForUsageLogging.IsDynamic ? addedForUsageLogging.DynamicID : "",
                        SetResolvedBenchmarks = addedForUsageLogging.IsResolved ? addedForUsageLogging.ResolvedIDs.ToArray() : new string[] { },
                    });
                }
            }
            catch (Exception e)
            {
                LogUsageUtilities.LogLoggingException(LoggingConstants.UsageLogging, e, "SetComparisonBenchmark");
            }

            // Unlike the currency and series removal paths, this runs as a labelled long-running
            // operation rather than a plain model-thread action.
            return ChartDirtyActionOnOperation(() =>
            {
                _priceChart.SetCompBenchmarkIdentifiers(benchmarks, removalType);
            },  OperationBehavior.LongRunning, "Setting Comparison Benchmark");
        }

        #endregion
        #region Comparison Plots & Analytics

        public IdentifiersState ComparisonIdentifiersState => _comparisonIdentifiersState.Value;

        private readonly BoundProperty<IdentifiersState> _comparisonIdentifiersState;

        /// <summary>
        /// The series is named by string and removed on the model side, and the chart is marked
        /// dirty afterwards.
        /// </summary>
        public Task RemoveCompSeriesAsync(string compSeriesName)
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                _priceChart.RemoveCompSeries(compSeriesName);
            });
        }

        #endregion
    }
}
