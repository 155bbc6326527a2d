/*
 * Connects a price chart to its XML template in both directions. AddTemplateDataToChart fills the
 * chart from the parsed template and keeps the index date, value, ticker and relative benchmark
 * that population produced. GetSaveDoc extracts the chart's current state back into an XML
 * document. Two further readers take older settings straight from the parsed template: comparison
 * tickers, which become comparison benchmarks on the chart's ID manager, and the chart mode, which
 * is mapped to a DataMode.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification = "I'll get to this soon; it's WIP.")]
    internal class PriceChartTemplatizer : ICS_Templatizer<PriceChartTemplate, ICS_PriceChart>
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof (PriceChartTemplatizer));

        /// <summary>
        /// These four values keep their defaults until AddTemplateDataToChart has run, because they
        /// are only copied from the populator there.
        /// </summary>
        internal string IndexValue { get; private set; }

        internal string IndexDate { get; private set; }

        internal string IndexTicker { get; private set; }

        internal BenchmarkIdentifierInfo RelativeBenchmark { get; private set; }

        public PriceChartTemplatizer(ICS_State state, ICS_PriceChart chart, string xml_in, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
            : base(state, chart, xml_in, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        internal override void AddTemplateDataToChart()
        {
            var templater = new PriceChartPopulator(m_pState, m_Chart, ChartTemplate, _chartingFeatureCollection, _isPrototypeTemplate);
            // Population writes the custom annotations into the inherited _customAnnots field. The
            // index values are read only after this call, so they reflect the populated chart.
            templater.PopulateChart(out _customAnnots, Enumerable.Empty<string>());
            IndexDate = templater.IndexDate;
            IndexValue = templater.IndexValue;
            IndexTicker = templater.IndexTicker;
            RelativeBenchmark = templater.RelativeBenchmark;
        }

        protected override System.Xml.XmlDocument GetSaveDoc(bool wantValidAG)
        {
            var extractor = new PriceChartExtractor(m_Chart, m_pState, TemplateXml, _chartingFeatureCollection);
            // wantValidAG is passed through unchanged to the extractor, and the extracted template
            // object is then serialized to XML.
            return extractor.ExtractTemplate(wantValidAG).ToXml();
        }

        public bool GetLegacyCompareToTicker()
        {
            // Becomes true for any entry with a non-empty Type, even one whose type matches none
            // of the three branches. The result therefore says whether legacy entries exist, not
            // whether benchmarks were added.
            bool foundTickers = false;
            foreach (var thisCompareToTicker in ChartTemplate.CompareToTickers.LegacyCompareToTicker)
            {
                if (!string.IsNullOrEmpty(thisCompareToTicker.Type))
                {
                    foundTickers = true;
                    string type = thisCompareToTicker.Type;
                    if (type == "User")
                    {
                        foreach (var ticker in thisCompareToTicker.Tickers)
                        {
                            var idManager = m_Chart.IDManager;
                            // Each ticker is added as its own single-item list, so three tickers
                            // mean three separate AddComparisonBenchmarks calls.
                            idManager.AddComparisonBenchmarks(new List<BenchmarkIdentifierInfo>() { Benchmarks.BenchmarkIdentifiersManager.CreateTickerBenchmark(ticker) });
                        }
                    }
                    else if (type == "Benchmark")
                    {
                        foreach (var bench in thisCompareToTicker.Tickers)
                        {
                            var idManager = m_Chart.IDManager;
                            idManager.AddComparisonBenchmarks(new List<BenchmarkIdentifierInfo>() { BenchmarkIdentifiersManager.CreateDynamicBenchmark(bench) });
                        }
                    }
                    else if (type == "Item")
                    {
                        // Entries that fail to parse are dropped; for example, Tickers {"12",
                        // "abc", "7"} gives BM {12, 7}. Only those IDs go to
                        // TranslateWidgetBenchmarkIDs, together with the benchmark menus.
                        List<int> BM = new List<int>();
                        foreach (string thisItem in thisCompareToTicker.Tickers)
                        {
                            int myInt;
                            if (Int32.TryParse(thisItem, out myInt))
                            {
                                BM.Add(myInt);
                            }
                        }

                        IBenchmarkResolutionService resolutionService = m_pState.ServiceProvider.GetService<IBenchmarkResolutionService>();
                        BenchmarkMenus menus = m_pState.ServiceProvider.GetService<IStaticResourceManager>().BenchmarkMenus;
                        var OutBenchmarkResolvedStrings = resolutionService.TranslateWidgetBenchmarkIDs(BM, menus);

                        // Each resolved string is added as a dynamic benchmark, the same way as in
                        // the Benchmark branch.
                        foreach (string thisBMString in OutBenchmarkResolvedStrings)
                        {
                            var idManager = m_Chart.IDManager;
                            idManager.AddComparisonBenchmarks(new List<BenchmarkIdentifierInfo>() { BenchmarkIdentifiersManager.CreateDynamicBenchmark(thisBMString) });
                        }
                    }
                }
            }
            return foundTickers;
        }

        /// <summary>
        /// Get the data mode directly from the template document.
        /// </summary>
        public DataMode GetLegacyDataMode()
        {
            PriceChartTemplate template = ChartTemplate;

            string myString = string.Empty;
            // A null or empty ChartMode is looked up as an empty description.
            if (!string.IsNullOrEmpty(template.ChartMode))
            {
                myString = template.ChartMode;
            }
            DataMode myChartMode;
            // A description that matches no DataMode value falls back to default(DataMode).
            if (!typeof(DataMode).TryGetEnumFromDescription(myString, out myChartMode))
            {
                myChartMode = default(DataMode);
            }
            return myChartMode;
        }
    }
}
