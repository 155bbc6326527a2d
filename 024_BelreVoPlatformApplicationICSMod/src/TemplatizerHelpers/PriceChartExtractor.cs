using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using System.Xml.XPath;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using ChartDocument = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ChartDocument;
using PlotDataModeInfo = BelreVo.Platform.Application.ICS.Model.ChartTypes.PlotDataModeInfo;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Extracts a chart template from a ICS_PriceChart instance
    /// </summary>
    public class PriceChartExtractor : ChartExtractorBase<PriceChartTemplate>
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="chart">The chart instance</param>
        /// <param name="state">The ICS state</param>
        /// <param name="xmlIn">The mini template</param>
        /// <param name="chartingFeatureCollection">Charting features collection</param>
        public PriceChartExtractor(ICS_PriceChart chart, ICS_State state, string xmlIn, ChartingFeatureCollection chartingFeatureCollection)
            : 
            base(chart, state, xmlIn, chartingFeatureCollection)
        {
        }


        /// <summary>
        /// Extracts a chart template from the chart instance specified in the constructor
        /// </summary>
        /// <param name="wantValidAg">Troubleshooting purposes only.  If you have corrupted chart data, and you know your current chart data is valid, then you can 
        /// pass true to regenerate a new set of AG's.
        /// </param>
        /// <returns>The chart template</returns>
        public override PriceChartTemplate ExtractTemplate(bool wantValidAg)
        {
            // The chart document is built before the template so that PopulateTemplate can read
            // from it.
            ChartDocument chartDoc = CreateChartDocument(wantValidAg);
            PriceChartTemplate toRet = new PriceChartTemplate();

            PopulateTemplate(toRet, chartDoc, wantValidAg);

            return toRet;
        }

        /// <summary>
        /// Populates the given template with the given chart document
        /// </summary>
        /// <param name="toPopulate">Templlate to populate.  Must not be null.</param>
        /// <param name="chartDoc">Chart document containing data.  Must not be null.</param>
        /// <param name="wantValidAG">True if want valid AG's. False otherwise.</param>
        protected override void PopulateTemplate(PriceChartTemplate toPopulate, ChartDocument chartDoc, bool wantValidAG)
        {
            // Compare-to tickers are set before the base populate runs. The global flag is raised
            // only when at least one exists, and PriceChartPopulator later reads that flag.
            toPopulate.CompareToTickers.Benchmarks = GetCompareToTickers();
            if (toPopulate.CompareToTickers.Benchmarks.Any())
            {
                _state.SetGlobalVariable("varCOMPARE_TO_TICKERS", "TRUE");
            }

            base.PopulateTemplate(toPopulate, chartDoc, wantValidAG);
        }


        private IEnumerable<BenchmarkItem> GetCompareToTickers()
        {
            // The cast assumes _chart is an ICS_PriceChart; for this extractor the constructor's
            // parameter type guarantees that.
            var tombstoneBmInfos = (_chart as ICS_PriceChart).IDManager.GetComparisonBenchmarks();
            var toRet = new List<BenchmarkItem>();

            int idx = 0;
            foreach (BenchmarkIdentifierInfo tombstone in tombstoneBmInfos)
            {
                BenchmarkItem bm;
                if (!tombstone.IsDynamic)
                {
                    //this is actually a ticker/primary security, and therefore can't have custom groups, so we can assume user is the only type.
                    bm = new BenchmarkItem { BenchmarkType = "User", BenchmarkValue = tombstone.ResolvedIDs.FirstOrDefault() };
                }
                else
                {
                    bm = new BenchmarkItem { BenchmarkType = "Benchmark", BenchmarkValue = tombstone.DynamicID };
                }

                // The index records the entry's position in the collection, so the order is
                // rebuilt on populate. For example, three tombstones get indexes 0, 1 and 2.
                bm.Index = idx;
                // checked makes the counter throw OverflowException instead of wrapping to a
                // negative index.
                checked {++idx;} 
                toRet.Add(bm);
            }
            return toRet;
        }


        /// <summary>
        /// Specialized logic to create a plot template for a chart instance
        /// </summary>
        /// <param name="plotObj">The plot on the chart instance.  Must not be null.</param>
        /// <returns>The plot element to be added to the chart template</returns>
        protected override IcsPlot CreateIcsPlot(ICS_Plot plotObj)
        {
            var toRet = base.CreateIcsPlot(plotObj);
            toRet.PlotDataMode = PlotDataModeInfo.CreatePlotDataModeInfoElement(plotObj.DataModeInfo);

            var relToBms = new RelativeBenchmarks();
            // -1 means no benchmark is active. It stays -1 when no kept entry has IsActive set.
            relToBms.SelectedIndex = -1;
            // The capacity is only a sizing hint; fewer items may be added because empty values
            // are skipped.
            var relToBmList = new List<BenchmarkItem>(plotObj.RelativeBenchmarks.Benchmarks.Count);
            int listCount = 0;

            foreach (BenchmarkIdentifierInfo active in plotObj.RelativeBenchmarks.Benchmarks)
            {
                var bm = new BenchmarkItem();
                if (active.IsDynamic == false)
                {
                    //this is actually a ticker/primary security, and therefore can't have custom groups, so we can assume user is the only type.
                    bm.BenchmarkType = "User";
                    bm.BenchmarkValue = active.ResolvedIDs.FirstOrDefault();
                }
                else
                {
                    bm.BenchmarkType = "Benchmark";
                    bm.BenchmarkValue = active.DynamicID;
                }

                // Entries with an empty value are dropped without using up an index. For example,
                // if the second of three benchmarks is empty, the kept ones get indexes 0 and 1.
                if (!string.IsNullOrEmpty(bm.BenchmarkValue))
                {
                    bm.Index = listCount;
                    relToBmList.Add(bm);
                    if (active.IsActive)
                    {
                        // If several entries are active, the last kept one wins.
                        relToBms.SelectedIndex = bm.Index;
                    }
                    checked{++listCount;}
                }
            }

            relToBms.Benchmarks = relToBmList;

            toRet.RelativeBenchmarks = relToBms;

            return toRet;
        }
    }
}
