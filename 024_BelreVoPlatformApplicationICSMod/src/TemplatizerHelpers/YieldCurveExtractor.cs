/*
 * Builds a YieldCurveChartTemplate from a live YieldCurveChart, the reverse of
 * YieldCurveChartPopulator. First it writes the chart's non-primary identifiers into the template
 * as compare-to benchmarks, then runs the realtime reconciliation helper, then hands off to the
 * base population. Spread plots store their spread mode as JSON on the plot XML. The series
 * behaviors "Yield Curve" and "Yield Curve Spread" are swapped for their legacy counterparts from
 * the series library. Featurizing of series behaviors is turned off.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.Serialization;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Services;
using Newtonsoft.Json;
using ChartDocument = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ChartDocument;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
	public class YieldCurveExtractor : ChartExtractorBase<YieldCurveChartTemplate>
	{
		private readonly YieldCurveChart _yieldCurveChart;

		public YieldCurveExtractor(YieldCurveChart chart, ICS_State state, string xmlIn, ChartingFeatureCollection chartingFeatureCollection)
			: base(chart, state, xmlIn, chartingFeatureCollection)
		{
			_yieldCurveChart = chart;
		}
        /// <summary>
        /// Maps each current behavior Id (Item1) to the legacy Id (Item2) that is saved in its
        /// place. SwapBehavior uses the first pair that matches.
        /// </summary>
        private static readonly IEnumerable<Tuple<string, string>> SeriesSwapList
         = new List<Tuple<string, string>>
        {
            new Tuple<string, string>("Yield Curve",        "Yield Curve Legacy"),
            new Tuple<string, string>("Yield Curve Spread", "Yield Curve Spread Legacy"),
        };

		#region Populate the templates from a chart object

		protected override void PopulateTemplate(YieldCurveChartTemplate toPopulate, ChartDocument chartDoc, bool wantValidAG)
		{
            // #325413 - update compareToTickers from all NonprimaryGraphedIdentifier
		    toPopulate.CompareToTickers.Benchmarks = GetCompareToTickers();

			// upgrade the body yieldCurveSpread,  yieldCurveSpreadBenchmark, YieldCurveSpreadClose data item node.
			YieldCurveRealtimeFeatureReconciliationHelper.HelpWithSerialization(_yieldCurveChart, _chartingFeatureCollection);

			base.PopulateTemplate(toPopulate, chartDoc, wantValidAG);

		}
        private IEnumerable<BenchmarkItem> GetCompareToTickers()
        {
            var benchmarks = new List<BenchmarkItem>();
            // Each identifier becomes a "User" benchmark with a running index. For example, three
            // identifiers give Index 0, 1 and 2 in IDManager order, which is the order
            // InitializeCompareItems reads back.
            int idx = 0;
            foreach(var idOrExp in _yieldCurveChart.IDManager.NonPrimaryGraphedIdentifiers)
            {
                var item = new BenchmarkItem {BenchmarkType = "User", BenchmarkValue = idOrExp, Index = idx++};
                benchmarks.Add(item);

            }
            return benchmarks;
        }
		#endregion

		#region Utility methods for extracting a chart
        public override YieldCurveChartTemplate ExtractTemplate(bool wantValidAg)
        {
            var chartDoc = CreateChartDocument(wantValidAg);
            var ret = new YieldCurveChartTemplate();
            PopulateTemplate(ret, chartDoc, wantValidAg);
            return ret;
        }

		protected override IcsPlot CreateIcsPlot(ICS_Plot plotObj)
		{
			var plotXml = base.CreateIcsPlot(plotObj);

			// The spread mode is written only for plots of this type that have an overlord whose
			// Serf is this same plot object; other plots keep the base XML.
			if (plotObj.Type == "Yield Curve Spread Plot")
			{
				var serfOverlord = _yieldCurveChart.SpreadPlotOverlords.FirstOrDefault(ol => ol.Serf == plotObj);
				if (serfOverlord != null)
				{
					plotXml.YieldCurveSpreadModeJson = JsonConvert.SerializeObject(serfOverlord.SpreadMode);
				}
			}

			return plotXml;
		}

        /// <summary>
        /// On a match, behavior is replaced by the library's legacy behavior and true is returned.
        /// If the library has no such entry, an InvalidOperationException is thrown. With no match,
        /// behavior stays as it was and false is returned.
        /// </summary>
        private bool SwapBehavior(ref SeriesBehavior behavior)
        {
            var oldId = behavior.Id;
            foreach (var swap in SeriesSwapList)
            {
                if (oldId == swap.Item1)
                {
                    SeriesBehavior newBehavior;
                    if (!_state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>().TryGetSeries(swap.Item2, out newBehavior))
                        throw new InvalidOperationException(string.Format("The Series Library must support Legacy Type: {0}", swap.Item2));
                    behavior = newBehavior;

                    return true;
                }
            }
            return false;
        }

        protected override SeriesBehavior ApplySeriesBehaviorSwap(SeriesBehavior original)
        {
            // The true/false result is ignored here; the swapped behavior, or the unchanged
            // original, is returned.
            SwapBehavior(ref original);
            return original;
        }

		protected override ICS_Series GetTemplateSeries(ICS_Series originalSeries)
		{
            var behavior = originalSeries.SeriesBehavior;
            // When a swap happens, a copy of the series is built with the legacy SeriesInfo and an
            // empty list. Otherwise the same series instance is returned.
            if (SwapBehavior(ref behavior)) //Swap from YC to YC_Legacy if this is a YC chart
		    {
                var seriesInfo = new SeriesInfo(behavior);
		        return ICS_Factories.CopySeriesObject(_state, originalSeries, seriesInfo, new List<string>());
		    }
		    return originalSeries;
		}

		#endregion

		protected override bool ShouldFeaturizeSeriesBehaviors()
		{
			// Returns false unconditionally, so behaviors are never featurized when extracting a
			// yield curve chart.
			return false;
		}
	}
}
