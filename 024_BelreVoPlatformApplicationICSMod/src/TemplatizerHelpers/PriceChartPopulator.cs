using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.General;
using PlotDataModeInfo = BelreVo.Platform.Application.ICS.Model.ChartTypes.PlotDataModeInfo;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Concrete implementation of a chart populator for Price Charts. This class is responsible for populating
    /// an existing ICS_PriceChart object instance with the information from the chart pro template after
    /// it has been deserialized from the xml.
    /// </summary>
    public class PriceChartPopulator : StandardChartPopulator<PriceChartTemplate, ICS_PriceChart>
    {
        /// <summary>
        /// Creates an instance of PriceChartPopulator
        /// </summary>
        /// <param name="state">Main state object that contains pointers to the main ICS services</param>
        /// <param name="chart">The ICS_PriceChart instance that <i>chartTemplate</i> will be populated into</param>
        /// <param name="chartTemplate">The deserialized and processed chart pro xml</param>
        /// <param name="chartingFeatureCollection">Charting features collection</param>
        /// <param name="isPrototypePopulator">Indicates if this populator is a prototype populator</param>
        public PriceChartPopulator(ICS_State state, ICS_PriceChart chart, PriceChartTemplate chartTemplate, 
            ChartingFeatureCollection chartingFeatureCollection, bool isPrototypePopulator)
            : base(state, chart, chartTemplate, chartingFeatureCollection, isPrototypePopulator)
        {
        }

        /// <summary>
        /// Gets the index value for the indexed plot from the legacy chart document information
        /// </summary>
        internal string IndexValue { get; private set; }

        /// <summary>
        /// Gets the index date for the indexed plot from the legacy chart document information
        /// </summary>
        internal string IndexDate { get; private set; }

        /// <summary>
        /// Gets the index ticker for the indexed plot from the legacy chart document information
        /// </summary>
        internal string IndexTicker { get; private set; }

        /// <summary>
        /// Gets the relative to benchmark for the plot from the legacy chart document information
        /// </summary>
        internal BenchmarkIdentifierInfo RelativeBenchmark { get; private set; }

        /// <summary>
        /// Populates a Price Chart instance with the information from the chart pro XML template file
        /// </summary>
        /// <param name="customAnnotations">Custom annotations to convert into ICS metadata</param>
        /// <param name="tickersToGroupForMetadata">only used in the synchronizer</param>
        internal override void PopulateChart(out IList<CustomAnnotationMetadata> customAnnotations, IEnumerable<string> tickersToGroupForMetadata)
        {
            Contract.Requires(tickersToGroupForMetadata != null);

            // The compare-to tickers are merged with the caller's tickers, and Union removes
            // duplicates, so the base metadata grouping sees each ticker only once.
            IEnumerable<string> toPass = _chartTemplate.CompareToTickers.Benchmarks.Select(bm=>bm.BenchmarkValue).Union(tickersToGroupForMetadata);

            base.PopulateChart(out customAnnotations, toPass);

            // Compare items are added only when the extractor set the global flag or sync mode is
            // on. This check must run after the base populate.
            if (_state.GetVariable("varCOMPARE_TO_TICKERS") == "TRUE" || GetSyncMode())
            {
                AddCompareItems(_chartTemplate.CompareToTickers);  
            }
        }

        /// <summary>
        /// Extends the base implementation to add the Compare-To tickers to the chart
        /// </summary>
        protected override void SetSyncMode()
        {
            // Compare items are added before the base sync-mode handling runs.
            AddCompareItems(_chartTemplate.CompareToTickers);
            base.SetSyncMode();
        }

        /// <summary>
        /// Retrieves the index value, index date, the index ticker and the relative benchmark for this PriceChart
        /// </summary>
        protected override void HandleLegacyVariables()
        {
            // The legacy values are read from state variables, so they depend on those variables
            // being set before this call.
            IndexValue = _state.GetVariable("varINDEX_VALUE");
            IndexDate = _state.GetVariable("varINDEX_DATE");
            IndexTicker = _state.GetVariable("varINDEX_TICKER");
            RelativeBenchmark = GetLegacyRelativeToTicker();
        }


        /// <summary>
        /// Set up a plot with chart pro plot info
        /// </summary>
        /// <param name="plotObj">The ICS_Plot instance to populate. Must not be null.</param>
        /// <param name="plotXml">The xml represenation of the plot. Must not be null.</param>
        protected override void InitIcsPlotObject(ICS_Plot plotObj, IcsPlot plotXml)
        {
            // Null arguments are silently ignored rather than raising an error.
            if (plotObj == null || plotXml == null)
            {
                return;
            }

            base.InitIcsPlotObject(plotObj, plotXml);

            // Relative benchmarks are restored only when a data mode selection is present. Without
            // one, the plot keeps its existing mode and benchmarks.
            if (plotXml.PlotDataMode != null && !string.IsNullOrEmpty(plotXml.PlotDataMode.DataModeSelection))
            {
                PlotDataModeInfo selection = PlotDataModeInfo.CreatePlotDataInfo(plotXml.PlotDataMode);
                // The data mode is applied before the benchmarks are set.
                plotObj.SetDataMode(selection, true);

                var relToBmTemplate = new SortedDictionary<int, BenchmarkIdentifierInfo>();
         
                // This assumes RelativeBenchmarks is not null whenever a data mode is present.
                foreach (BenchmarkItem relToBmElement in plotXml.RelativeBenchmarks.Benchmarks)
                {
                    BenchmarkIdentifierInfo bmInfo;
                    switch (relToBmElement.BenchmarkType)
                    {
                        case "Benchmark":
                            bmInfo = BenchmarkIdentifiersManager.CreateDynamicBenchmark(relToBmElement.BenchmarkValue);
                            break;

                        case "User":
                            bmInfo = BenchmarkIdentifiersManager.CreateTickerBenchmark(relToBmElement.BenchmarkValue);
                            break;
                        default:
                            // An unknown type aborts the whole plot setup rather than skipping the
                            // entry.
                            throw new InvalidOperationException("Invalid type of relative benchmark");
                    }

                    // Only the entry whose index equals SelectedIndex becomes active. A
                    // SelectedIndex of -1 leaves every entry inactive.
                    if (relToBmElement.Index == plotXml.RelativeBenchmarks.SelectedIndex)
                    {
                        bmInfo.IsActive = true;
                    }
                    else
                    {
                        bmInfo.IsActive = false;
                    }

                    // The sorted dictionary restores the saved order by index. A duplicate index
                    // makes Add throw ArgumentException.
                    relToBmTemplate.Add(relToBmElement.Index, bmInfo);
                }

                // With no entries, the plot's current benchmarks are left untouched instead of
                // being cleared.
                if (relToBmTemplate.Count > 0)
                {
                    plotObj.SetBenchmarks(relToBmTemplate.Values.ToList());
                }
            }
        }

        private BenchmarkIdentifierInfo GetLegacyRelativeToTicker()
        {
            var benchmarkId = _chartTemplate.Benchmark.CurrentValue;
            var benchmarkType = _chartTemplate.Benchmark.Type;
            // The local market index is the fallback whenever the legacy flag is off, the type is
            // not recognized, or translation fails.
            var defaultToReturn = BenchmarkIdentifiersManager.CreateDynamicBenchmark("localmarketindex");

            if (_state.GetVariable("varBENCHMARK_TICKER") == "TRUE")
            {
                if (benchmarkType == "User")
                {
                    defaultToReturn = BenchmarkIdentifiersManager.CreateTickerBenchmark(benchmarkId);
                }
                else if (benchmarkType == "Item" && Int32.TryParse(benchmarkId, out var widgetId))
                {
                    var benchmarkService = _state.ServiceProvider.GetService<IBenchmarkResolutionService>();
                    var benchmarkMenus = _state.ServiceProvider.GetService<IStaticResourceManager>().BenchmarkMenus;
                    var legacyBenchmarksGuid = benchmarkService.TranslateWidgetBenchmarkIDs(new List<int> { widgetId }, benchmarkMenus);

                    // Only the first translated ID is used. A missing or empty result keeps the
                    // fallback.
                    string toUse = legacyBenchmarksGuid.FirstOrDefault();
                    if (!string.IsNullOrEmpty(toUse))
                    {
                        defaultToReturn = BenchmarkIdentifiersManager.CreateDynamicBenchmark(toUse);
                    }
                }
            }

            return defaultToReturn;
        }

        private void AddCompareItems(CompareToTickers compareTickers)
        {
            var benchmarkItemsInTickers = new SortedDictionary<int, BenchmarkIdentifierInfo>();

            foreach (BenchmarkItem bm in compareTickers.Benchmarks)
            {
                BenchmarkIdentifierInfo bmInfo;
                switch (bm.BenchmarkType)
                {
                    case "Benchmark":
                        bmInfo = BenchmarkIdentifiersManager.CreateDynamicBenchmark(bm.BenchmarkValue);
                        break;

                    case "User":
                        bmInfo = BenchmarkIdentifiersManager.CreateTickerBenchmark(bm.BenchmarkValue);
                        break;
                    default:
                        throw new InvalidOperationException("Invalid type of relative benchmark");
                }
                // Entries are ordered by their saved index, and a duplicate index throws
                // ArgumentException.
                benchmarkItemsInTickers.Add(bm.Index, bmInfo);
            }

            // Comparison benchmarks are added in index order, using the ticker-removal mode.
            _chart.IDManager.AddComparisonBenchmarks(benchmarkItemsInTickers.Values.ToList(), TickersChangedRemovalType.TickerRemoval);
        }
    }
}
