/*
 * Reads the XML that defines chart and series properties, handing documents whose Labels/Version
 * is below 2 to IcsLabelXmlParser and parsing the rest here. The private constructor reads the
 * version first, then walks every ChartLabels and SeriesLabels Label element, and each becomes an
 * FdsChartPropertyDefinition. Each definition has a LabelDefinition holding an IdType plus
 * EndOfDayMode and IntradayMode sections. A section holds an initial source (Fql or Text), an
 * optional stitching calculation with its own real-time and time-and-sales fields, and an optional
 * Args name/value map. Structural problems throw FormatException through Fail, and unknown
 * elements are rejected unless the version is 3 or higher.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    /// <summary>
    /// Xml Parser for Generic Charting property definitions
    /// </summary>
    public class FdsChartPropertyXmlParser
    {
        private readonly int _formatVersion;
        private readonly IEnumerable<FdsChartPropertyDefinition> _chartPropertyDefinitions;
        private readonly IEnumerable<FdsChartPropertyDefinition> _seriesPropertyDefinitions;

        /// <summary>
        /// Parses the chart and series property definitions from the given xml
        /// </summary>
        /// <param name="xml"></param>
        /// <param name="chartPropertyDefinitions"></param>
        /// <param name="seriesPropertyDefinitions"></param>
        public static void ParsePropertyDefinitions(string xml, 
            out IEnumerable<FdsChartPropertyDefinition> chartPropertyDefinitions, 
            out IEnumerable<FdsChartPropertyDefinition> seriesPropertyDefinitions)
        {
            // DTD processing is prohibited and no resolver is set, so a document with a DOCTYPE
            // makes the reader throw and no external entities are loaded.
            using (var stringReader = new StringReader(xml))
            using (var xmlReader = XmlReader.Create(stringReader,
                new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
            {
                // XPathDocument loads the whole document into a read-only tree, which the
                // navigator below queries.
                var xPathDocument = new XPathDocument(xmlReader);
                var xPathNavigator = xPathDocument.CreateNavigator();
                
                // Documents with Version 1 (anything below 2) go to the older label parser;
                // Version 2, 3 or higher is parsed by this class.
                if (xPathNavigator.SelectSingleNode(XPaths.FormatVersionPath).ValueAsInt < (int)FeatureVersion.IntroducedVersion)
                {
                    // old format: use IcsLabelXmlParser
                    var parser = new IcsLabelXmlParser(xPathNavigator);
                    chartPropertyDefinitions = parser.BelreVoLabels;
                    seriesPropertyDefinitions = parser.SeriesLabels;
                }
                else
                {
                    // new format: use FdsChartPropertyXmlParser
                    var parser = new FdsChartPropertyXmlParser(xPathNavigator);
                    
                    // These are already complete lists, because the constructor parses every label
                    // eagerly.
                    chartPropertyDefinitions = parser.ChartPropertyDefinitions;
                    seriesPropertyDefinitions = parser.SeriesPropertyDefinitions;
                }
            }
        }

        /// <summary>
        /// Every parse error becomes a FormatException. Code after a Fail call relies on it never
        /// returning; for example, resultType.Value is reached only when a result type was found.
        /// </summary>
        private static void Fail(string failureMessage)
        {
            throw new FormatException(failureMessage);
        }

        /// <summary>
        /// True when the document's version is at least the feature's; with version 2,
        /// Supports(FutureVersion) is false, and with version 3 it is true.
        /// </summary>
        private bool Supports(FeatureVersion feature)
        {
            var versionNumber = (int) feature;
            return _formatVersion >= versionNumber;
        }

        /// <summary>
        /// Version thresholds: 2 is the first format this class parses, and from 3 onward unknown
        /// elements are skipped instead of failing.
        /// </summary>
        private enum FeatureVersion
        {
            IntroducedVersion = 2,
            FutureVersion = 3
        }

        private static class XPaths
        {
            /// <summary>
            /// Expressions are compiled once against an empty document's navigator. A compiled
            /// XPathExpression can be evaluated by any navigator, and its relative paths resolve
            /// from the node it is run on.
            /// </summary>
            static XPaths()
            {
                var xPathNavigator = (new XmlDocument()).CreateNavigator();
                FormatVersionPath = xPathNavigator.Compile("Labels/Version");
                SeriesLabelsPath = xPathNavigator.Compile("Labels/SeriesLabels/Label");
                ChartLabelsPath = xPathNavigator.Compile("Labels/ChartLabels/Label");
                IdTypeAttributePath = xPathNavigator.Compile("@IdType");
                IntradayModeDefinitionPath = xPathNavigator.Compile("IntradayMode");
                EndOfDayModeDefinitionPath = xPathNavigator.Compile("EndOfDayMode");
                LabelDefinitionPath = xPathNavigator.Compile("LabelDefinition");
                InitialSourceDefinitionPath = xPathNavigator.Compile("InitialValue");
                FqlPath = xPathNavigator.Compile("Fql");
                TextPath = xPathNavigator.Compile("Text");
                StitchingValuePath = xPathNavigator.Compile("StitchingValue");
                IntradaySourcePath = xPathNavigator.Compile("Intraday");
                TimeAndSalesDefinitionPath = xPathNavigator.Compile("TimeSales");
                RealTimeDefinitionPath = xPathNavigator.Compile("RealTime");
                CalculationAttributePath = xPathNavigator.Compile("@Calculation");
                ArgsPath = xPathNavigator.Compile("Args");
                NameAttributePath = xPathNavigator.Compile("@Name");
                ValueAttributePath = xPathNavigator.Compile("@Value");
            }

            /// <summary>
            /// XPath expression for the element that denotes the version of this Xml document
            /// </summary>
            public static XPathExpression FormatVersionPath { get; private set; }

            /// <summary>
            /// XPath expression for the desired chart property definitions
            /// </summary>
            public static XPathExpression ChartLabelsPath { get; private set; }

            /// <summary>
            /// XPath expression for the desired series property definitions
            /// </summary>
            public static XPathExpression SeriesLabelsPath { get; private set; }

            /// <summary>
            /// Attribute on a LabelDefinition element that names its ID type.
            /// </summary>
            public static XPathExpression IdTypeAttributePath { get; private set; }

            /// <summary>
            /// XPath expression for the intraday definitions section
            /// </summary>
            public static XPathExpression IntradayModeDefinitionPath { get; private set; }

            /// <summary>
            /// XPath expression for the end-of-day (a.k.a. concluded) definitions section
            /// </summary>
            public static XPathExpression EndOfDayModeDefinitionPath { get; private set; }

            /// <summary>
            /// XPath expression for the element that contains data relevant
            /// to Labels
            /// </summary>
            public static XPathExpression LabelDefinitionPath { get; private set; }

            /// <summary>
            /// XPath expression for the element that contains the initialization
            /// definitions
            /// </summary>
            public static XPathExpression InitialSourceDefinitionPath { get; private set; }

            /// <summary>
            /// XPath expression for the element that contains an FQL definition
            /// </summary>
            public static XPathExpression FqlPath { get; private set; }

            /// <summary>
            /// XPath expression for the element that contains a plain-text definition
            /// </summary>
            public static XPathExpression TextPath { get; private set; }

            /// <summary>
            /// XPath expression for the element that contains the dynamic, per-attribute
            /// calculator
            /// </summary>
            /// <seealso cref="CalculationAttributePath"/>
            public static XPathExpression StitchingValuePath { get; private set; }

            /// <summary>
            /// Child of a StitchingValue element that holds its RealTime and TimeSales definitions.
            /// </summary>
            public static XPathExpression IntradaySourcePath { get; private set; }
            public static XPathExpression TimeAndSalesDefinitionPath { get; private set; }
            public static XPathExpression RealTimeDefinitionPath { get; private set; }

            /// <summary>
            /// XPath expression for the attribute that contains the name of the requested
            /// calculator
            /// </summary>
            public static XPathExpression CalculationAttributePath { get; private set; }

            /// <summary>
            /// Element whose children carry the Name and Value attributes read by
            /// ParseVariablesMapping.
            /// </summary>
            public static XPathExpression ArgsPath { get; private set; }
            public static XPathExpression NameAttributePath { get; private set; }
            public static XPathExpression ValueAttributePath { get; private set; }
        }

        /// <summary>
        /// Chart property definitions parsed from the xml.
        /// </summary>
        public IEnumerable<FdsChartPropertyDefinition> ChartPropertyDefinitions
        {
            get { return _chartPropertyDefinitions; }
        }

        /// <summary>
        /// Series property definitions parsed from the xml.
        /// </summary>
        public IEnumerable<FdsChartPropertyDefinition> SeriesPropertyDefinitions
        {
            get { return _seriesPropertyDefinitions; }
        }

        /// <summary>
        /// The version must be read before the label elements, since every Supports check during
        /// parsing reads _formatVersion. While that field is still 0, unknown elements would fail
        /// even in version 3 documents.
        /// </summary>
        private FdsChartPropertyXmlParser(XPathNavigator xPathNav)
        {
            Contract.Requires(null != xPathNav);

            _formatVersion = ParseVersionElement(xPathNav);
            _chartPropertyDefinitions = ParseLabelElements(xPathNav.Select(XPaths.ChartLabelsPath));
            _seriesPropertyDefinitions = ParseLabelElements(xPathNav.Select(XPaths.SeriesLabelsPath));
        }

        private int ParseVersionElement(XPathNavigator xpathNav)
        {
            Contract.Requires(null != xpathNav);

            // ValueAsInt converts the Version text with XML integer rules and throws if the text
            // is not an integer.
            var version = xpathNav.SelectSingleNode(XPaths.FormatVersionPath).ValueAsInt;
            return version;
        }

        private IEnumerable<FdsChartPropertyDefinition> ParseLabelElements(
            XPathNodeIterator labelIterator)
        {
            Contract.Requires(null != labelIterator);

            // Copying into a List forces every label to be parsed now, so format errors surface
            // from the constructor and not on a later enumeration.
            var list = new List<FdsChartPropertyDefinition>();
            foreach (var nav in labelIterator)
            {
                list.Add(ParseFdsChartProperty((XPathNavigator) nav));
            }

            return list;
        }

        private FdsChartPropertyDefinition ParseFdsChartProperty(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            // Name and ResultType start unset because they are required; the other fields keep
            // these defaults when their elements are absent.
            string name = null;
            FdsChartPropertyResultType? resultType = null;
            string displayName = string.Empty;
            string statName = string.Empty;
            string statFormula = string.Empty;
            bool hideFromPropertyLibrary = false;

            var childIterator = nav.SelectChildren(XPathNodeType.Element);
            // Children are matched by local name in any order; if an element repeats, its last
            // value wins.
            foreach (XPathNavigator childNav in childIterator)
            {
                switch (childNav.LocalName)
                {
                    case "Name":
                        name = childNav.Value;
                        if (string.IsNullOrWhiteSpace(name)) Fail("Name is null or whitespace");
                        break;

                    case "ResultType":
                        // Any failure of the description lookup is rethrown as a FormatException
                        // that carries the original message.
                        try
                        {
                            var resultTypeString = childNav.Value;
                            resultType = (FdsChartPropertyResultType)
                                EnumExtensionMethods.GetEnumFromDescription(
                                    typeof (FdsChartPropertyResultType),
                                    resultTypeString);
                        }
                        catch(Exception e)
                        {
                            Fail(e.Message);
                        }
                            break;

                    case "DisplayName":
                        displayName = childNav.Value;
                        break;

                    case "StatName":
                        statName = childNav.Value;
                        break;

                    case "StatFormula":
                        statFormula = childNav.Value;
                        break;

                    case "HideFromPropertyLibrary":
                        // ValueAsBoolean follows XML boolean rules, so both true and 1 give true.
                        hideFromPropertyLibrary = childNav.ValueAsBoolean;
                        break;

                    // Skipped here because it is parsed separately after the loop, through
                    // LabelDefinitionPath.
                    case "LabelDefinition":
                        break;

                    default:
                        // In a version 2 document an unknown child such as Color fails; from
                        // version 3 on it is ignored.
                        if (!Supports(FeatureVersion.FutureVersion))
                        {
                            Fail(string.Format("Unhandled property element element: '{0}'",
                                childNav.LocalName));
                        }
                        break;
                }
            }

            // Checked after the loop so the required elements may appear in any order, while a
            // blank Name already failed inside the loop.
            if (name == null || resultType == null)
            {
                Fail(string.Format("Missing required element definition on property {0}",
                    name ?? "UNNAMED"));
            }

            var defn = ParseFdsChartPropertyDataSourceDefinition(
                nav.SelectSingleNode(XPaths.LabelDefinitionPath));

            return new FdsChartPropertyDefinition(
                name,
                resultType.Value,
                defn,
                displayName,
                statName,
                statFormula,
                hideFromPropertyLibrary);
        }

        private FdsChartDataSourceDefinition ParseFdsChartPropertyDataSourceDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            // The raw attribute text is kept so that an unrecognised IdType can still be passed on
            // as a custom ID.
            var idTypeString = nav.SelectSingleNode(XPaths.IdTypeAttributePath).Value;
            FdsChartPropertyIdType idType = FdsChartPropertyIdType.CustomId;
            FdsChartPropertyIdType idTypeCandidate;
            // IdType text that matches a known description selects that type and stores an empty
            // custom ID. Any other text, such as MyIdType, falls back to CustomId and becomes the
            // custom ID string itself.
            if (EnumExtensionMethods.TryGetEnumFromDescription(typeof (FdsChartPropertyIdType), idTypeString, out idTypeCandidate))
            {
                idType = idTypeCandidate;
            }

            // The EndOfDayMode and IntradayMode sections are parsed with the same per-mode rules.
            var concluded = ParsePerModeDataSourceDefinition(nav.SelectSingleNode(XPaths.EndOfDayModeDefinitionPath));
            var intraday = ParsePerModeDataSourceDefinition(nav.SelectSingleNode(XPaths.IntradayModeDefinitionPath));
            
            return new FdsChartDataSourceDefinition(
                idType,
                (idType == FdsChartPropertyIdType.CustomId) ? idTypeString : string.Empty,
                concluded,
                intraday);
        }

        private FdsChartPropertyPerModeDataSourceDefinition ParsePerModeDataSourceDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            var initialSource = ParseInitialSourceDefinition(nav.SelectSingleNode(XPaths.InitialSourceDefinitionPath));
            // StitchingValue and Args are optional: without them the section gets a null stitching
            // source and an empty variable map.
            var stitchingSource = ParseCalculationSourceDefinition(nav.SelectSingleNode(XPaths.StitchingValuePath));
            var variablesMap = ParseVariablesMapping(nav.SelectSingleNode(XPaths.ArgsPath));

            return new FdsChartPropertyPerModeDataSourceDefinition(
                initialSource, stitchingSource, variablesMap);
        }

        private IDictionary<string, string > ParseVariablesMapping(XPathNavigator nav)
        {
            // Each child of Args adds one Name-to-Value entry. The indexer overwrites, so with two
            // children named x only the later value is kept. A missing Args gives an empty map,
            // not null.
            var dictionary = new Dictionary<string, string>();
            if (nav == null)
            {
                return dictionary;
            }
            foreach (XPathNavigator child in nav.SelectChildren(XPathNodeType.Element))
            {
                var name = child.SelectSingleNode(XPaths.NameAttributePath).Value;
                var value = child.SelectSingleNode(XPaths.ValueAttributePath).Value;
                dictionary[name] = value;
            }
            return dictionary;
        }
        
        private CalculationSourceDefinition ParseCalculationSourceDefinition(XPathNavigator nav)
        {
            if (nav == null)
            {
                return null;
            }
            // Without a Calculation attribute the stitching calculation is named NoOp.
            string attributeName = "NoOp";
            var attributeNav = nav.SelectSingleNode(XPaths.CalculationAttributePath);
            if (attributeNav != null)
            {
                attributeName = attributeNav.Value;
            }
            var calc = new CalculationDefinition(attributeName);
            // The initial source comes from the StitchingValue element's own Fql or Text child,
            // not from a nested InitialValue.
            var initial = ParseInitialSourceDefinition(nav);
            var intraday = ParseIntradaySourceDefinition(nav.SelectSingleNode(XPaths.IntradaySourcePath));

            return new CalculationSourceDefinition(initial, intraday, calc);
        }

        private IntradayDefinition ParseIntradaySourceDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            // RealTime is required by ParseRealTimeDefinition, while TimeSales may be absent and
            // then becomes null.
            var realTimeDefinition = ParseRealTimeDefinition(
                nav.SelectSingleNode(XPaths.RealTimeDefinitionPath));
            var timeSaleDefinition = ParseTimeAndSalesDefinition(
                nav.SelectSingleNode(XPaths.TimeAndSalesDefinitionPath));

            var intrDefn = new IntradayDefinition(realTimeDefinition, timeSaleDefinition);
            return intrDefn;
        }

        private IInitialSourceDefinition ParseInitialSourceDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            // Fql takes precedence: when both Fql and Text children exist, Text is ignored, and
            // with neither the result is null.
            var fqlNav = nav.SelectSingleNode(XPaths.FqlPath);
            IInitialSourceDefinition initSrcDefnResult;

            if (null != fqlNav)
            {
                initSrcDefnResult = ParseFqlInitialSourceDefinition(fqlNav);
            }
            else
            {
                var textNav = nav.SelectSingleNode(XPaths.TextPath);
                if (null != textNav)
                {
                    initSrcDefnResult = new PlainTextDefinition(textNav.Value);
                }
                else
                {
                    initSrcDefnResult = null;
                }
            }

            return initSrcDefnResult;
        }
        
        private RealTimeDefinition ParseRealTimeDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            BinStrategy? binStrategy = null;
            string fieldName = null;

            // Both FieldName and BinStrategy must appear; BinStrategy is matched against the
            // enum's descriptions, not its member names.
            var childIterator = nav.SelectChildren(XPathNodeType.Element);
            foreach (XPathNavigator childNav in childIterator)
            {
                switch (childNav.LocalName)
                {
                    case "FieldName":
                        fieldName = childNav.Value;
                        break;
                    case "BinStrategy":
                        binStrategy = (BinStrategy)
                            EnumExtensionMethods.GetEnumFromDescription(typeof (BinStrategy), childNav.Value);
                        break;

                    default:
                        if (!Supports(FeatureVersion.FutureVersion))
                        {
                            Fail(string.Format("Unhandled RT Definition element: '{0}'",
                                childNav.LocalName));
                        }
                            break;
                }
            }

            // Checked after the loop, so the two elements may come in either order; if one
            // repeats, the last one counts.
            if (!binStrategy.HasValue || null == fieldName)
            {
                Fail("Missing required definition");
            }

            return new RealTimeDefinition(fieldName, binStrategy.Value);
        }

        private TimeSalesDefinition ParseTimeAndSalesDefinition(XPathNavigator nav)
        {
            if (nav == null) return null;
            // Only FieldName is recognised, and a TimeSales element without one fails.
            var childIterator = nav.SelectChildren(XPathNodeType.Element);
            string fieldName = null;
            foreach (XPathNavigator childNav in childIterator)
            {
                switch (childNav.LocalName)
                {
                    case "FieldName":
                        fieldName = childNav.Value;
                        break;

                    default:
                        if (!Supports(FeatureVersion.FutureVersion))
                        {
                            Fail(string.Format("Unhandled Time and Sales Definition element: '{0}'",
                                childNav.LocalName));
                        }
                            break;
                }
            }

            if (null == fieldName)
            {
                Fail("Missing required definition");
            }

            return new TimeSalesDefinition(fieldName);
        }

        private FqlDefinition ParseFqlInitialSourceDefinition(XPathNavigator nav)
        {
            Contract.Requires(null != nav);

            // Defaults: no time zone, and TimeSpan.MaxValue as cache time when no CacheTime
            // element is given. Formula is not checked and stays null if absent.
            bool useTimezone = false;
            string timezone = string.Empty;
            string fqlFormula = null;
            var cacheTime = TimeSpan.MaxValue;

            var childIterator = nav.SelectChildren(XPathNodeType.Element);
            foreach (XPathNavigator childNav in childIterator)
            {
                switch (childNav.LocalName)
                {
                    case "Formula":
                        fqlFormula = childNav.Value;
                        break;

                    case "CacheTime":
                        // CacheTime is given in whole seconds, so 300 gives a five-minute span;
                        // TimeSpan's hours-minutes-seconds constructor rolls values above 59 into
                        // larger units.
                        cacheTime = new TimeSpan(0, 0, childNav.ValueAsInt);
                        break;

                    case "TimeZoneInfo":
                        timezone = childNav.Value;
                        // The mere presence of TimeZoneInfo turns on time zone use, even when its
                        // text is empty.
                        useTimezone = true;
                        break;

                    default:
                        if (!Supports(FeatureVersion.FutureVersion))
                        {
                            Fail(string.Format("Unhandled Fql Initial Source Definition element: '{0}'",
                                childNav.LocalName));
                        }
                            break;
                }
            }

            var fqlDefn = new FqlDefinition(fqlFormula, cacheTime, useTimezone, timezone);
            return fqlDefn;
        }
    }
}
