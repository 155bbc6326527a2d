/*
 * Adapts the generic ICS_Templatizer to spread charts. Loading a template hands the parsed
 * SpreadChartTemplate to a SpreadChartPopulator that builds the chart. Saving runs a
 * SpreadChartExtractor over the current chart and the template XML and serializes the result.
 */
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class SpreadChartTemplatizer : ICS_Templatizer<SpreadChartTemplate, ICS_SpreadChart>
    {
        public SpreadChartTemplatizer(ICS_State state, ICS_SpreadChart chart, string xml_in, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
            : base(state, chart, xml_in, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        /// <summary>
        /// The populator fills m_Chart from ChartTemplate and writes any custom annotations into
        /// the base class's _customAnnots field. An empty sequence is passed as its second
        /// argument.
        /// </summary>
        internal override void AddTemplateDataToChart()
        {
            var spreadChartPopulator = new SpreadChartPopulator(m_pState, m_Chart, ChartTemplate, _chartingFeatureCollection, _isPrototypeTemplate);
            spreadChartPopulator.PopulateChart(out _customAnnots, Enumerable.Empty<string>());
        }

        /// <summary>
        /// wantValidAG is passed through to the extractor; the template it extracts from the
        /// current chart state is returned as a new XML document.
        /// </summary>
        protected override System.Xml.XmlDocument GetSaveDoc(bool wantValidAG)
        {
            var spreadChartExtractor = new SpreadChartExtractor(m_Chart, m_pState, TemplateXml, _chartingFeatureCollection);
            var template = spreadChartExtractor.ExtractTemplate(wantValidAG);
            return template.ToXml();
        }

        private readonly static ILog Log = LogManager.GetLogger(typeof(SpreadChartTemplatizer));
    }
}
