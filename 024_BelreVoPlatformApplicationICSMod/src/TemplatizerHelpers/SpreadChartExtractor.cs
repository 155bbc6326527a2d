using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using ChartDocument = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ChartDocument;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Extracts a chart template from a ICS_SpreadChart instance
    /// </summary>
    public class SpreadChartExtractor : ChartExtractorBase<SpreadChartTemplate>
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="chart">The chart instance</param>
        /// <param name="state">The ICS state</param>
        /// <param name="xmlIn">The mini template</param>
        /// <param name="chartingFeatureCollection">Charting features collection</param>
        public SpreadChartExtractor(ICS_SpreadChart chart, ICS_State state, string xmlIn, ChartingFeatureCollection chartingFeatureCollection)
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
        public override SpreadChartTemplate ExtractTemplate(bool wantValidAg)
        {
            ChartDocument chartDoc = CreateChartDocument(wantValidAg);
            SpreadChartTemplate toRet = new SpreadChartTemplate();

            PopulateTemplate(toRet, chartDoc, wantValidAg);

            return toRet;
        }

        /// <summary>
        /// Populates the given template with the given chart document
        /// </summary>
        /// <param name="toPopulate">Templlate to populate.  Must not be null.</param>
        /// <param name="chartDoc">Chart document containing data.  Must not be null.</param>
        /// <param name="wantValidAG">True if want valid AG's. False otherwise.</param>
        protected override void PopulateTemplate(SpreadChartTemplate toPopulate, ChartDocument chartDoc, bool wantValidAG)
        {
            // The base populate runs first; the spread-specific fields are filled after it.
            base.PopulateTemplate(toPopulate, chartDoc, wantValidAG);
            // The cast assumes _chart is an ICS_SpreadChart, which the constructor's parameter
            // type ensures.
            var spreadChart = (ICS_SpreadChart) _chart;
            toPopulate.SpreadOption = spreadChart.SpreadOption.GetDescription();
            toPopulate.Relative = GetRelative();
        }

        private Benchmark GetRelative()
        {
            var toRet = new Benchmark();
            
            // Only the first active relative benchmark is saved. If none is active, an empty
            // Benchmark is returned.
            BenchmarkIdentifierInfo allBM = ((ICS_SpreadChart) _chart).RelativeBenchmarks.FirstOrDefault(x => x.IsActive);
            if (allBM != null)
            {
                if (allBM.IsDynamic)
                {
                    toRet.Type = "Benchmark";
                    toRet.CurrentValue = allBM.DynamicID;
                }
                else
                {
                    toRet.Type = "User";
                    // FirstOrDefault yields an empty value when a non-dynamic benchmark has no
                    // resolved IDs, as in the price chart extractor.
                    toRet.CurrentValue = allBM.ResolvedIDs.FirstOrDefault();
                }
            }
            return toRet;
        }
    }
}
