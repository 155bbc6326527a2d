using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Services;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// This class contains the functionality involved in populating a spread chart.
    /// </summary>
    public class SpreadChartPopulator : ChartPopulatorBase<SpreadChartTemplate, ICS_SpreadChart>
    {
        #region Constructor

        /// <summary>
        /// A constructor to create the class.
        /// </summary>
        /// <param name="state">A reference to the ICS State</param>
        /// <param name="chart">A reference to the Spread Chart we are loading the Template into.</param>
        /// <param name="chartTemplate">A reference to the Spread Chart Template we are loading into the Chart.</param>
        /// <param name="chartingFeatureCollection">Features the ICSX file has or does not have.</param>
        /// <param name="isPrototypeTemplate">Whether or not the current template is an ICSX prototype template.</param>
        public SpreadChartPopulator(ICS_State state, ICS_SpreadChart chart, SpreadChartTemplate chartTemplate, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
            : base(state, chart, chartTemplate, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        #endregion

        #region ChartPopulatorBase Override

        internal override void PopulateChart(out IList<CustomAnnotationMetadata> customAnnotations, IEnumerable<string> tickersToGroupForMetadata)
        {
            Contract.Requires(tickersToGroupForMetadata != null);

            // The relative benchmark ticker is queued with the metadata tickers so its metadata
            // request goes out in the same batch; Distinct keeps a ticker that is both a grouped
            // ticker and the relative from being queued twice.
            IEnumerable<string> tickersToQueue = System.Linq.Enumerable.Append(tickersToGroupForMetadata, _chartTemplate.Relative.CurrentValue).Distinct();
            QueueTickerMetadataRequest(tickersToQueue);

            customAnnotations = new List<CustomAnnotationMetadata>();
            PopulatePrimaryYAxisPosition();
            SetEndOfLineLabels();
            SetSeriesProperties();
            SetChartAttributes();

            // Mapping in ICS
            MapIcsVariables();
            // Mapping in FDS Chart
            SetFdsVariables();
            UpgradeIcsObjectBeforeAdding();
            
            // A HashSet collects each ticker once even when the ICS variables, the varID global,
            // the series and the primary tickers repeat it, so the resolve call receives no
            // duplicates.
            HashSet<string> listFds = new HashSet<string>();
            foreach (KeyValuePair<string, IcsVariable> kvp in _icsVariableMap)
            {
                if (!string.IsNullOrEmpty(kvp.Value.Ticker))
                {
                    listFds.Add(kvp.Value.Ticker);
                }
            }

            if (!string.IsNullOrEmpty(_state.GetVariable("varID")))
            {
                listFds.Add(_state.GetVariable("varID"));
            }

            foreach (Series series in _chartTemplate.Chart.Series)
            {
                if (!string.IsNullOrEmpty(series.Ticker))
                {
                    listFds.Add(series.Ticker);
                }
            }

            foreach (PrimaryTicker primaryTicker in _chartTemplate.PrimaryTickers)
            {
                if (!string.IsNullOrEmpty(primaryTicker.Ticker))
                {
                    listFds.Add(primaryTicker.Ticker);
                }
            }

            // The resolved list and the out list of symbols are read by matching index, so both
            // are assumed to have the same length and order; a shorter resolved list would throw
            // in the loop below.
            List<string> identifiersFullyResolved = _state.ServiceProvider.GetServiceOrThrow<IWidgetResolution>()
                .PerformWidgetResolve(listFds, true, out var lstFdsResolvedSymbols)
                .ToList();
            var lstFds = lstFdsResolvedSymbols.ToList();

            // Maps each ticker as it appears in the template to its fully resolved form, for
            // example "ABC" to "ABC-US". A later lookup throws KeyNotFoundException if the
            // resolver left out a ticker that was sent.
            var strLookUp = new Dictionary<string, string>();
            for (var i = 0; i < lstFds.Count; i++)
            {
                // The indexer is used rather than Add, so when two symbols come back the same the
                // later resolved value wins instead of throwing.
                strLookUp[lstFds[i]] = identifiersFullyResolved[i];
            }

            // Replace all occurrences of a ticker from the template with its fully resolved version.
            foreach (KeyValuePair<string, IcsVariable> keyValuePair in _icsVariableMap)
            {
                if (!string.IsNullOrEmpty(keyValuePair.Value.Ticker))
                {
                    keyValuePair.Value.Ticker = strLookUp[keyValuePair.Value.Ticker];
                }
            }

            // varID is read again rather than cached; it must still match the value that was put
            // into listFds, or the lookup below fails.
            if (!string.IsNullOrEmpty(_state.GetVariable("varID")))
            {
                _state.SetGlobalVariable("varID", strLookUp[_state.GetVariable("varID")]);
            }

            foreach (Series series in _chartTemplate.Chart.Series)
            {
                if (!string.IsNullOrEmpty(series.Ticker))
                {
                    series.Ticker = strLookUp[series.Ticker];
                }
            }

            foreach (PrimaryTicker primaryTicker in _chartTemplate.PrimaryTickers)
            {
                if (!string.IsNullOrEmpty(primaryTicker.Ticker))
                {
                    primaryTicker.Ticker = strLookUp[primaryTicker.Ticker];
                }
            }

            // FDS properties are added only after the tickers have been rewritten, so they see the
            // resolved identifiers.
            AddFdsProperties();

            IList<SeriesDrawingData> tools = GetSeriesDrawingToolsFromTemplate();

            // Add data objects using the main FDSChart template.
            if (_chartTemplate.Version.Major > 6 || (_chartTemplate.Version.Major == 6 && _chartTemplate.Version.Minor >= 5))
            {
                // The condition accepts 6.5 and any later version, so 6.5, 7.0 and 7.5 all take
                // this branch.
                AddIcsDataUsingFdsChartTemplate(tools);

                // ICS Variables for annotations are contained in chart.data, but not in Chart.DataPrioritized.
                // Therefore, we need to use chart.data in order to set values for these varaibles.
                List<ChartData> dataFromChartData = _chartTemplate.Chart.Data.Where(data => TemplatizerUtils.IsAnnotation(data.Id)).ToList();
                var fdsChartToOldDataMap = GenerateIdsForDataUpgrade(_icsVariableMap, FdsChartHierarchyAndSeriesToDataMap, dataFromChartData);

                CycleThroughFdsChartDataAndCreateIcsData(tools, dataFromChartData, fdsChartToOldDataMap);
            }
            else
            {
                List<ChartData> dataFromChartDataPrioritized = _chartTemplate.Chart.DataPrioritized.ToList();
                var fdsChartToOldDataMap = GenerateIdsForDataUpgrade(_icsVariableMap, FdsChartHierarchyAndSeriesToDataMap, dataFromChartDataPrioritized);

                CycleThroughFdsChartDataAndCreateIcsData(tools, dataFromChartDataPrioritized, fdsChartToOldDataMap);
            }

            var addedSeries = new List<string>();
            // Names of the series that already have drawing tools; those series are added but left
            // out of the spread/yield assignment below.
            var old1yvars = new HashSet<string>(tools.Select(data => data.Name));

            // Only series that have data children and also have a parent take part, since a series
            // with no parent plot could not be assigned to either plot.
            var tmp = FdsChartHierarchyAndSeriesToDataMap.FdsChartSeriesWithDataChildren.Intersect(FdsChartHierarchyAndSeriesToDataMap.FdsChartSeriesWithParents);
            foreach (var p in tmp)
            {
                // _icsVariableMap[p.Name] throws if a series has no matching ICS variable; the
                // check runs only after AddSeries returns true, because of && short-circuiting.
                if ((AddSeries(p, tools, customAnnotations, true) == true) && (_icsVariableMap[p.Name].Type == "ICS Series") && (!old1yvars.Contains(p.Name)))
                {
                    addedSeries.Add(p.Name);
                }
            }

            SetChartXAxis();
            AddAllPlots();

            // spread chart requires two plots
            if (_chart.GetNumPlots() != 2)
            {
                // This check runs after AddAllPlots and before any series is assigned, because the
                // assignment below reads Plots[0] and treats every other plot as the yield plot.
                throw new FormatException("Plots should be 2!");
            }

            var spreadTickers = new HashSet<string>();
            // assign series to the plots
            foreach (string ser in addedSeries)
            {
                ICS_Series series = _chart.GetSeries(ser);
                if (series != null)
                {
                    // A series whose parent is the first plot is a spread; a series in any other
                    // plot is a yield. Only spread tickers become primary identifiers later.
                    if ((series.Parent as ICS_Plot)?.Name == _chart.Plots[0].Name)
                    {
                        _chart.Plot1SpreadSeries.Add(series);
                        series.DescriptionFormatString = "Spread";
                        string strTicker = series.GetTicker();
                        if (!string.IsNullOrEmpty(strTicker))
                        {
                            spreadTickers.Add(strTicker);
                        }
                    }
                    else
                    {
                        series.DescriptionFormatString = "Yield";
                        _chart.Plot2YieldSeries.Add(series);
                    }
                }
            }

            // The count check runs after composite options are added, so any series that step adds
            // are included in the counts.
            AddCompositeOptions();

            // final QA: controls that "spread" and "yield" series are sure of what they are
            int countSpreads = _chart.Plot1SpreadSeries.Count;
            int countYields = _chart.Plot2YieldSeries.Count;
            // Valid layouts pair each spread with a yield and add one comparable yield, for
            // example 2 spreads with 3 yields. Zero spreads, or any other yield count, rejects the
            // template.
            if ((countSpreads < 1) || (countYields != (countSpreads + 1)))
            {
                throw new FormatException("Yield Plot should have exactly one more series than the Spread Plot");
            }

            // Identify the Plot 2 Comparable Yield
            ICS_Series plot2CompSeries = GetPlot2CompSeries();
            _chart.Plot2CompYieldSeries = plot2CompSeries;
            // The comparable yield is taken out of Plot2YieldSeries, so after this the spread and
            // yield lists are equal in length.
            _chart.Plot2YieldSeries.Remove(plot2CompSeries);
            // ics sets the spread option
            string spreadOption = string.Empty;
            if (!string.IsNullOrEmpty(_chartTemplate.SpreadOption))
            {
                spreadOption = _chartTemplate.SpreadOption;
            }

            SpreadOption spdOption;
            // An empty or unknown SpreadOption description falls back to SpotSpd_TsySpd.
            if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(SpreadOption), spreadOption, out spdOption))
            {
                spdOption = SpreadOption.YieldMaturity;
            }

            _chart.SetSpreadOption(spdOption);

            SetSyncMode();
            SetComparison(_chartTemplate.Relative);

            // compute the collection of identifiers
            IEnumerable<string> prims = spreadTickers.Union(_chartTemplate.PrimaryTickers.Select(ticker => ticker.Ticker));
            SetPrimaryIdState(prims);
            SetIsIdLocked(_chartTemplate);
            AddAnnotations();
            SetChartDates();
            InitializePlots();
            SetChartFrequency();
            SetChartTypeBehavior();
        }

        #endregion

        #region Spread Chart Specific

        /// <summary>
        /// Create an IdentifiersWell and set it in the Chart
        ///  this uses the combination of the identifiers specified in the Chart file for
        ///  the Spread Chart, along with those identifiers specified in the ICS
        ///  variables section.
        /// </summary>
        /// <param name="prims">The Primary Identifiers that are to be set in the chart.</param>
        private void SetPrimaryIdState(IEnumerable<string> prims)
        {
            IList<string> appendedTickers = prims.ToList();
            var travellingList = new List<string>();
            // With no identifiers the travelling list stays empty instead of First() throwing.
            if (appendedTickers.Any())
            {
                travellingList.Add(appendedTickers.First());
            }

            var state = new IdentifiersState(appendedTickers, travellingList);
            if (state.Equals(_chart.PrimaryIdentifiersState))
            {
                // Force the state to change, otherwise listeners to the PrimaryIdStateChanged event
                // may not be notified if the primary identifiers have been reset to what they already were.
                _chart.SetPrimaryIdentifiersState(IdentifiersState.Empty, false);
            }

            _chart.SetPrimaryIdentifiersState(state, false);
            SetPrimaryIdStateFromTemplateIdsAndTravellingIds(state);
        }

        /// <summary>
        /// Set the relative benchmarks for a Comparison or Relative.
        /// this comparison object determines which comparison object should be
        /// used and how many comparisons we can have. Currently, this only has one
        /// comparison, and there is no logic about how many comparisons we should
        /// have.
        /// </summary>
        /// <param name="comparison">The comparison that we are trying to set relative of.</param>
        private void SetComparison(Benchmark comparison)
        {
            // If this just fails out, then it will use the default comparison set
            //  when the Chart is created.
            string strComparison = comparison.CurrentValue;
            if (string.IsNullOrEmpty(strComparison))
            {
                return;
            }

            var benchmarkIds = new List<BenchmarkIdentifierInfo>();
            // "User" makes a fixed ticker benchmark, "Benchmark" makes a dynamic one, and "Item"
            // is a numeric menu id that is translated into dynamic benchmarks. Any other type, or
            // an Item that does not parse as an int, leaves the chart's default comparison.
            if (comparison.Type == "User")
            {
                benchmarkIds.Add(BenchmarkIdentifiersManager.CreateTickerBenchmark(strComparison));
            }
            else
            {
                if (comparison.Type == "Benchmark")
                {
                    benchmarkIds.Add(BenchmarkIdentifiersManager.CreateDynamicBenchmark(strComparison));
                }
                else
                {
                    if (comparison.Type == "Item")
                    {
                        int itemNum;
                        if (int.TryParse(strComparison, out itemNum))
                        {
                            List<string> benchmarks = _state.ServiceProvider.GetService<IBenchmarkResolutionService>().TranslateWidgetBenchmarkIDs(
                                new List<int>{itemNum},
                                _state.ServiceProvider.GetService<IStaticResourceManager>().BenchmarkMenus);
                            benchmarkIds.AddRange(benchmarks.Select(BenchmarkIdentifiersManager.CreateDynamicBenchmark));
                        }
                    }
                }
            }

            // Benchmarks are replaced only when at least one was built, so a translation that
            // returns nothing keeps the existing benchmarks.
            if (benchmarkIds.Any())
            {
                _chart.SetRelativeBenchmarks(benchmarkIds);
            }
        }

        /// <summary>
        /// Spread Yield Plot should have a comparable forward yield series, as well as the plot2 "comparable yield"
        /// the designation for this series is comparable=1 and forwardComparable=1 in the Chart.ICS file.
        /// </summary>
        /// <returns>An ICS_Series representing the comparable yield series.</returns>
        private ICS_Series GetPlot2CompSeries()
        {
            // The comparable yield is found by removing the spread tickers from the yield tickers;
            // the first yield ticker left over is taken. Remove drops one occurrence at a time, so
            // duplicate tickers are counted one for one.
            List<string> plot2Tickers = new List<string>();
            foreach (string tick in _chart.Plot2YieldSeries.Select(ser => ser.Ticker))
            {
                plot2Tickers.Add(tick);
            }

            foreach (string tick in _chart.Plot1SpreadSeries.Select(ser => ser.Ticker))
            {
                plot2Tickers.Remove(tick);
            }

            if (plot2Tickers.Count == 0)
            {
                throw new FormatException("The spread chart XML is corrupt.");
            }

            // When several yield series share the leftover ticker, the first one is chosen.
            return _chart.Plot2YieldSeries.First(ser => ser.Ticker == plot2Tickers[0]);
        }

        #endregion Spread Chart Specific
    }
}
