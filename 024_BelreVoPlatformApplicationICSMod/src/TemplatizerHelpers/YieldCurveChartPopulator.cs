/*
 * Fills a live YieldCurveChart from a saved YieldCurveChartTemplate by building on the standard
 * populator and adding yield-curve rules. After the base population it rewrites a Today end date.
 * Before the base sync mode is set, it registers the template's compare-to benchmarks as
 * non-primary identifiers. Labels come from the behavior's label attribute when one exists. Spread
 * plots get their spread mode back from the JSON that YieldCurveExtractor stores.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    public class YieldCurveChartPopulator
        : StandardChartPopulator<YieldCurveChartTemplate, YieldCurveChart>
    {
        public YieldCurveChartPopulator(
            ICS_State state,
            YieldCurveChart chart,
            YieldCurveChartTemplate chartTemplate,
            ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
            : base(state, chart, chartTemplate, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        #region Stuff for populating the chart

        internal override void PopulateChart(
            out IList<CustomAnnotationMetadata> customAnnotations,
            IEnumerable<string> tickersToGroupForMetadata)
        {
            Contract.Requires(tickersToGroupForMetadata != null);
            // The end date is checked only after the base has populated the chart, so this rewrite
            // overrides whatever date the template supplied.
            base.PopulateChart(out customAnnotations, tickersToGroupForMetadata);

            //We need to convert the YC ENDDATE "Index of 1" to "latest" as the YC backend does not support going back a week
            if (ContextRelativeDateEnum.Today == _chart.EndDate.DateEnum)
            {
                _chart.SetEndDate("0");
            }
        }

        /// <summary>
        /// Sets the mode to be used when synchronizing colors (for when they are associated with the tickers).
        /// </summary>
        protected override void SetSyncMode()
        {
            // Benchmarks are registered only when the template lists some, and before
            // base.SetSyncMode, so the identifiers already exist when the sync mode is applied.
            if (_chartTemplate.CompareToTickers.Benchmarks.Any())
                InitializeCompareItems(_chartTemplate.CompareToTickers);
            base.SetSyncMode();
        }

        protected void InitializeCompareItems(CompareToTickers compareTickers)
        {
            var compareItems = new List<string>();

            // Only BenchmarkValue is kept, in the order the template lists the benchmarks; their
            // type and index are dropped.
            foreach (BenchmarkItem compareItem in compareTickers.Benchmarks)
            {
                compareItems.Add(compareItem.BenchmarkValue);
            }

            _chart.IDManager.InitializeNonPrimaryGraphedIdentifiers(compareItems);
        }

        protected override string ResolveLabel(string label,
                                               IList<string> attrs,
                                               SeriesBehavior behavior)
        {
            // A label stored in the behavior's chart attributes replaces the label passed in;
            // otherwise that label is returned unchanged.
            if (behavior.FdsChartAttributes.ContainsKey(FdsChartConstants.Label))
            {
                return behavior.FdsChartAttributes[FdsChartConstants.Label];
            }
            return label;
        }

        protected override void InitIcsPlotObject(ICS_Plot plotObj, IcsPlot plotXml)
        {
            base.InitIcsPlotObject(plotObj, plotXml);

            // Only plots the chart treats as spread plots carry YieldCurveSpreadModeJson, written
            // by YieldCurveExtractor.CreateIcsPlot.
            if (_chart.IsSpreadPlot(plotObj))
            {
                var serfOverlord = _chart.GetSpreadPlotOverlord(plotObj);

                // The spread mode is read with YieldCurveSpreadModeConverter and assigned before
                // ConstructCurveToSpreadMappings is called.
                serfOverlord.SpreadMode =
                    JsonConvert.DeserializeObject<SpreadMode>(plotXml.YieldCurveSpreadModeJson,
                                                              new YieldCurveSpreadModeConverter());

                serfOverlord.ConstructCurveToSpreadMappings();
            }

        }

        #endregion
    }
}
