/*
 * Handles templates for yield curve charts. Loading populates the chart from the parsed template,
 * and saving extracts the chart back into XML.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;
using System.Linq;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class YieldCurveTemplatizer : ICS_Templatizer<YieldCurveChartTemplate, YieldCurveChart>
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(YieldCurveTemplatizer));

        public YieldCurveTemplatizer(
            ICS_State state,
            YieldCurveChart chart,
            string xml_in,
            ChartingFeatureCollection chartingFeatureCollection,
            bool isPrototypeTemplate)
            : base(state, chart, xml_in, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        internal override void AddTemplateDataToChart()
        {
            // A populator fills the chart from the template and hands back the custom annotations.
            // An empty extra list is passed in.
            var populator = new YieldCurveChartPopulator(
                m_pState, m_Chart, ChartTemplate, _chartingFeatureCollection, _isPrototypeTemplate);
            populator.PopulateChart(out _customAnnots, Enumerable.Empty<string>());
        }

        protected override XmlDocument GetSaveDoc(bool wantValidAG)
        {
            // An extractor reads the current chart and the existing template XML and turns the
            // result into an XmlDocument. wantValidAG is passed through unchanged.
            YieldCurveExtractor yces = new YieldCurveExtractor(m_Chart, m_pState, TemplateXml, _chartingFeatureCollection);
            return yces.ExtractTemplate(wantValidAG).ToXml();
        }
    }
}
