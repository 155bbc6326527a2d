/*
 * Builds a list of user label definitions from a label file's text, which is either a
 * pipe-delimited list or XML. Null or empty text leaves the list empty. If the first
 * pipe-separated token is a recognized version marker, the text is read as a flat list of triples
 * and the format version is set to 0. Any other text is parsed as XML: the version element is read
 * first, then each node matched by UserLabelPath goes through a LabelElementParser.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using XPath = System.Xml.XPath;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class UserLabelFileParser : LabelFileParser
    {
        private IList<Property.Definition.FdsChartPropertyDefinition> _userLabels;

        public IList<Property.Definition.FdsChartPropertyDefinition> UserLabels
        {
            get { return _userLabels; }
        }

        public static readonly char SplitChar = '|';

        public UserLabelFileParser(string file)
        {
            _userLabels = new List<Property.Definition.FdsChartPropertyDefinition>();

            if (string.IsNullOrEmpty(file))
            {
                return;
            }

            string[] tokens = file.Split(SplitChar);

            string version = "Version1";
            string versionold = "Version=1";

            if (tokens.Length > 0)
            {
                if (tokens[0].Equals(version) || tokens[0].Equals(versionold))
                {
                    _formatVersion = 0;

                    string internalIdType = string.Empty;
                    // Tokens after the marker are consumed three at a time, and a trailing group
                    // of fewer than three is ignored: for "Version1|A|B|C|D|E" the loop reads A,
                    // B, C and stops because 4 + 2 is not below 6.
                    for (int i = 1; (i + 2) < tokens.Count(); i = i + 3)
                    {

                        internalIdType = tokens[i + 2];
                        Property.Definition.FdsChartPropertyIdType idType = GetLabelIdType(internalIdType);
                        // Only a custom identifier type keeps its raw third token as the internal
                        // id; every other type is stored with an empty one.
                        if (idType != Property.Definition.FdsChartPropertyIdType.CustomId)
                        {
                            internalIdType = string.Empty;
                        }

                        var definition = Property.Definition.FdsChartPropertyDefinition.CreateVersion1FdsChartPropertyDefinition(
                            tokens[i], tokens[i + 1], idType, Property.Definition.FdsChartPropertyResultType.String, internalIdType);

                        _userLabels.Add(definition);

                    }

                    return;
                }
            } 

            using (var sr = new System.IO.StringReader(file))
            {
                XPath.XPathDocument xPathDoc = new XPath.XPathDocument(sr);
                XPath.XPathNavigator xpathNav = xPathDoc.CreateNavigator();
                ParseVersionElement(xpathNav);
                ParseFile(xpathNav);
            }
        }

        private void ParseFile(XPath.XPathNavigator xpathNav)
        {
            foreach (XPath.XPathNavigator helperVarPathNav in xpathNav.Select(CompiledXParthExpressions.UserLabelPath))
            {
                var parser = new LabelElementParser(_formatVersion, helperVarPathNav);
                _userLabels.Add(parser.Label);
            }
        }
    }
}
