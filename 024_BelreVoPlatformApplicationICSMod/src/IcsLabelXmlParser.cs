/*
 * Reads label definitions from an XPath navigator over a label XML document into two lists, one
 * filled from the nodes matched by BelreVoLabelPath and the other from those matched by
 * SeriesLabelPath. The constructor creates both lists and then parses. The version element is read
 * before any label. Each matched node goes to a LabelElementParser together with _formatVersion,
 * and its Label is appended in document order.
 */
using System.Collections.Generic;
using XPath = System.Xml.XPath;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Parses (currently used) properties in an ICSLABELS.XML file.
    /// </summary>
    public class IcsLabelXmlParser : LabelFileParser
    {
        private IList<Property.Definition.FdsChartPropertyDefinition> _belrevoLabels;
        private IList<Property.Definition.FdsChartPropertyDefinition> _seriesLabels;


        public IList<Property.Definition.FdsChartPropertyDefinition> BelreVoLabels
        {
            get { return _belrevoLabels; }
        }
        public IList<Property.Definition.FdsChartPropertyDefinition> SeriesLabels
        {
            get { return _seriesLabels; }
        }

        /// <summary>
        /// Both lists must exist before ParseXml runs, because the parse methods append to them
        /// rather than assign them.
        /// </summary>
        internal IcsLabelXmlParser(XPath.XPathNavigator xPathNav)
        {
            _belrevoLabels = new List<Property.Definition.FdsChartPropertyDefinition>();
            _seriesLabels = new List<Property.Definition.FdsChartPropertyDefinition>();
            ParseXml(xPathNav);
        }

        /// <summary>
        /// Wraps raw XML text in an XPathDocument and runs the same navigator-based parse; the
        /// string reader is disposed once parsing returns.
        /// </summary>
        private void ParseXml(string xml)
        {
            using (var sr = new System.IO.StringReader(xml))
            {
                XPath.XPathDocument xPathDoc = new XPath.XPathDocument(sr);
                XPath.XPathNavigator xpathNav = xPathDoc.CreateNavigator();
                ParseXml(xpathNav);
            }

        }

        private void ParseXml(XPath.XPathNavigator xpathNav)
        {
            // Read before any label, since each LabelElementParser below receives _formatVersion.
            ParseVersionElement(xpathNav);

            // BelreVo labels are always added before series labels, each list in document order.
            ParseBelreVoLabelElements(xpathNav);
            ParseSeriesLabelElements(xpathNav);
        }
        private void ParseBelreVoLabelElements(XPath.XPathNavigator xpathNav)
        {
            foreach (XPath.XPathNavigator belrevoLabelPathNav in xpathNav.Select(CompiledXParthExpressions.BelreVoLabelPath))
            {
                var parser = new LabelElementParser(_formatVersion, belrevoLabelPathNav);
                _belrevoLabels.Add(parser.Label);
            }
        }

        private void ParseSeriesLabelElements(System.Xml.XPath.XPathNavigator xpathNav)
        {
            foreach (XPath.XPathNavigator labelElemNav in xpathNav.Select(CompiledXParthExpressions.SeriesLabelPath))
            {
                LabelElementParser parser = new LabelElementParser(_formatVersion, labelElemNav);
                _seriesLabels.Add(parser.Label);
            }
        }
    }

}
