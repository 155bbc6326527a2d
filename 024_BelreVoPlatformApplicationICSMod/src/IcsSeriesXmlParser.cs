/*
 * Parses an XML series-definition document into chart data sources, series behaviours and series
 * groups, and exposes them through public dictionaries once the constructor returns. Parse makes a
 * fixed sequence of passes over one XPathNavigator: format version, setting keys, date source,
 * then regular, calculation and custom data sources, then series entries and finally series
 * groups. Later passes read what earlier ones stored, so the order of those calls matters. A
 * format version read from the document decides which elements are allowed, and structural errors
 * surface from the constructor as InvalidDataException.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.XPath;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Each instance holds the result of parsing one document. Parse is private and only the
    /// constructor calls it, so a new parser is built for each document.
    /// </summary>
    public class IcsSeriesXmlParser
    {
        private static readonly log4net.ILog Log =
            log4net.LogManager.GetLogger(typeof(IcsSeriesXmlParser));

        /// <summary>
        /// Maps each gated feature to the lowest format version that enables it, and Supports
        /// compares _formatVersion against these values. FutureVersion is one past the highest
        /// feature, so 14. An unrecognised child element is therefore tolerated only in documents
        /// whose version is 14 or higher. For example, a version 13 document with an unknown child
        /// throws, while a version 14 document skips that child.
        /// </summary>
        private enum FeatureVersion
        {
            DataSourceVersion = 3,
            LineDrawStyleRoleRequiredVersion = 4,
            SeriesDefinedFormulaPropertiesDeprecatedVersion = 5,
            UserModifyDataModePropertyVersion = 7,
            MultipleIdLabelMaskVersion = 8,
            OptionalReportViewDataVersion = 9,
            IntradayDataItemVersion = 10,
            CalculationDataSourceDefinition = 11,
            SupportsAllTicksInDataSource = 12,
            CustomDataSourceDefinition = 13,
            FutureVersion = CustomDataSourceDefinition + 1,
        }

        /// <summary>
        /// These are integer copies of two feature versions, used directly in comparisons and in
        /// string.Format messages without a cast at each use.
        /// </summary>
        private const int DataSourceVersion = (int)FeatureVersion.DataSourceVersion;
        private const int LineDrawStyleRoleRequiredVersion = (int)FeatureVersion.LineDrawStyleRoleRequiredVersion;

        /// <summary>
        /// Format version from addseries/version, defaulting to 1. It is set first in Parse and
        /// read by every version check after that.
        /// </summary>
        private int _formatVersion;
        /// <summary>
        /// Controller state that ParseSeriesElement wraps in ControllerStateWrapper when it
        /// substitutes technical parameters into series menu titles.
        /// </summary>
        private State _state;
        /// <summary>
        /// Holds the distinct non-empty axisgroup names collected from all series.
        /// </summary>
        private HashSet<string> _axisGroups;
        /// <summary>
        /// Records whether addseries/datesource was present; a false value is accepted only for
        /// format versions below 3.
        /// </summary>
        private bool _hasDateSource;
        /// <summary>
        /// Draw style ids and stats read from seriesdefaults. Every series starts with these, and
        /// its own drawstyles or stats child may replace them.
        /// </summary>
        private IEnumerable<long> _defaultSeriesDrawStyleIds;
        private IEnumerable<string> _defaultSeriesStats;

        /// <summary>
        /// The x dimension paired with every series that uses the bare-fql form. It is either
        /// parsed from datesource or built in as a default.
        /// </summary>
        public DataSourceDimension DateSource { get; private set; }

        public IDictionary<string, SeriesBehavior> SeriesBehaviorsById { get; private set; }

        public IDictionary<string, SeriesBehaviorGroup> SeriesBehaviorGroupsById { get; private set; }

        /// <summary>
        /// Regular, calculation and custom data sources all share this one map, keyed by id. Ids
        /// must therefore be unique across the three kinds, or the duplicate check throws.
        /// </summary>
        public IDictionary<string, DataSourceDescriptor> DataSources { get; private set; }

        /// <summary>
        /// Maps a setting id, as used in the setting elements of formatted strings, to its setting
        /// key. It is filled from seriesprops before any formatted string is resolved.
        /// </summary>
        public IDictionary<string, string> SettingKeysById { get; private set; }

        /// <summary>
        /// Returns the internal set as an enumerable: names are unique, and as a HashSet it has no
        /// guaranteed order.
        /// </summary>
        public IEnumerable<string> AxisGroups
        {
            get { return _axisGroups; }
        }

        /// <summary>
        /// Holds the compiled XPath expressions, built once in the static constructor and shared by
        /// all parser instances. Paths starting with addseries are evaluated against the document
        /// root navigator. The other paths are relative to whichever element navigator they are
        /// applied to, and those beginning with @ select attributes.
        /// </summary>
        private static class ExpressionCache
        {
            static ExpressionCache()
            {
                XPathNavigator xpathNav = new XmlDocument().CreateNavigator();

                FormatVersionPath = XPathExpression.Compile("addseries/version");
                SeriesGroupPath = XPathExpression.Compile("addseries/seriesgroups/seriesgroup");
                SeriesIdPath = XPathExpression.Compile("seriesid");
                IdPath = XPathExpression.Compile("id");
                TypeAttributePath = XPathExpression.Compile("@type");
                MenuTitlePath = XPathExpression.Compile("menutitle");
                SeriesEntriesPath = XPathExpression.Compile("addseries/seriesentries");
                StringPath = XPathExpression.Compile("string");
                IdAttributePath = XPathExpression.Compile("@id");
                SettingPath = XPathExpression.Compile("setting");
                SeriesPropsPath = XPathExpression.Compile("seriesprops/prop");
                KeyPath = XPathExpression.Compile("key");
                KeyAttributePath = XPathExpression.Compile("@key");
                ValuePath = XPathExpression.Compile("value");
                SeriesPath = XPathExpression.Compile("series");
                DefaultDrawStylePath = XPathExpression.Compile("seriesdefaults/drawstyles");
                DefaultSeriesStatsPath = XPathExpression.Compile("seriesdefaults/stats");
                FqlPath = XPathExpression.Compile("fql");
                ExcludeDefaultDrawStylesAttrPath = XPathExpression.Compile("@excludedefaults");
                DataSourcePath = XPathExpression.Compile("addseries/datasources/datasource");
                CalculationDataSourcePath = XPathExpression.Compile("addseries/datasources/calculationdatasource");
                CustomDataSourcePath = XPathExpression.Compile("addseries/datasources/customdatasource");
                CacheTimeAttributePath = XPathExpression.Compile("@cachetime");
                IsFqlAttributePath = XPathExpression.Compile("@isfql");
                DataGroupPath = XPathExpression.Compile("datagroup");
                IsPrimaryAttributePath = XPathExpression.Compile("@isprimary");
                ReportViewInfoPath = XPathExpression.Compile("reportviewinfo");
                IsReportViewOptionalAttributePath = XPathExpression.Compile("@isoptional");
                IsShownInReportViewAttributePath = XPathExpression.Compile("@isshown");
                DrawStyleRolePath = XPathExpression.Compile("drawstyleroles/drawstylerole");
                StyleAttributePath = XPathExpression.Compile("@style");
                RoleAttributePath = XPathExpression.Compile("@role");
                FieldNamePath = XPathExpression.Compile("fieldname");
                ShortNamePath = XPathExpression.Compile("shortname");
                LabelFqlPath = XPathExpression.Compile("labelfql");
                CacheTimePath = XPathExpression.Compile("cachetime");
                DateSourcePath = XPathExpression.Compile("addseries/datesource");
                NeedsTickerPath = XPathExpression.Compile("needsticker");
                FiscalPath = XPathExpression.Compile("fiscal");
                TimeSalesFieldPath = XPathExpression.Compile("timesalesfield");
                RealTimeFieldPath = XPathExpression.Compile("realtimefield");
                BinStrategyAttributePath = XPathExpression.Compile("@binstrategy");
                DataSourceCollectionPath = XPathExpression.Compile("datasourcecollection");
                SingleDataSourcePath = XPathExpression.Compile("datasource");
                TransformedDataSourcesPath = XPathExpression.Compile("transformed");
                NonTransformedDataSourcesPath = XPathExpression.Compile("nontransformed");
            }

            public static XPathExpression FormatVersionPath { get; private set; }

            public static XPathExpression SeriesGroupPath { get; private set; }

            public static XPathExpression SeriesIdPath { get; private set; }

            public static XPathExpression IdPath { get; private set; }

            public static XPathExpression MenuTitlePath { get; private set; }

            public static XPathExpression SeriesEntriesPath { get; private set; }

            public static XPathExpression StringPath { get; private set; }

            public static XPathExpression IdAttributePath { get; private set; }

            public static XPathExpression TypeAttributePath { get; private set; }

            public static XPathExpression SettingPath { get; private set; }

            public static XPathExpression SeriesPropsPath { get; private set; }

            public static XPathExpression KeyPath { get; private set; }

            public static XPathExpression KeyAttributePath { get; private set; }

            public static XPathExpression ValuePath { get; private set; }

            public static XPathExpression SeriesPath { get; private set; }

            public static XPathExpression DefaultDrawStylePath { get; private set; }

            public static XPathExpression DefaultSeriesStatsPath { get; private set; }

            public static XPathExpression DataSourcePath { get; private set; }

            public static XPathExpression CalculationDataSourcePath { get; private set; }

            public static XPathExpression CustomDataSourcePath { get; private set; }

            public static XPathExpression CacheTimeAttributePath { get; private set; }

            public static XPathExpression IsFqlAttributePath { get; private set; }

            public static XPathExpression DataGroupPath { get; private set; }

            public static XPathExpression IsPrimaryAttributePath { get; private set; }

            public static XPathExpression ReportViewInfoPath { get; private set; }

            public static XPathExpression IsReportViewOptionalAttributePath { get; private set; }

            public static XPathExpression IsShownInReportViewAttributePath { get; private set; }

            public static XPathExpression DrawStyleRolePath { get; private set; }

            public static XPathExpression StyleAttributePath { get; private set; }

            public static XPathExpression RoleAttributePath { get; private set; }

            public static XPathExpression FieldNamePath { get; private set; }

            public static XPathExpression ShortNamePath { get; private set; }

            public static XPathExpression LabelFqlPath { get; private set; }

            public static XPathExpression CacheTimePath { get; private set; }

            public static XPathExpression DateSourcePath { get; private set; }

            public static XPathExpression NeedsTickerPath { get; private set; }

            public static XPathExpression FiscalPath { get; private set; }

            public static XPathExpression FqlPath { get; private set; }

            public static XPathExpression ExcludeDefaultDrawStylesAttrPath { get; private set; }

            public static XPathExpression TimeSalesFieldPath { get; private set; }

            public static XPathExpression RealTimeFieldPath { get; private set; }

            public static XPathExpression BinStrategyAttributePath { get; private set; }

            public static XPathExpression DataSourceCollectionPath { get; private set; }

            public static XPathExpression SingleDataSourcePath { get; private set; }

            public static XPathExpression TransformedDataSourcesPath { get; private set; }

            public static XPathExpression NonTransformedDataSourcesPath { get; private set; }
        }

        /// <summary>
        /// One axis of a data source, read from an x, y or datesource element.
        /// ParseDataSourceElement pairs an x and a y dimension into a DataItemDefinition and an
        /// FdsChartInfo.
        /// </summary>
        public class DataSourceDimension
        {
            /// <summary>
            /// The backing field is nullable so that MissingFields can tell a type that was never
            /// set from one that was set. The Type getter reports DataType.None in the unset case.
            /// </summary>
            private DataType? _type;

            public FqlDataItemDefinition Fql { get; internal set; }

            public RealTimeDataItemDefinition RealTime { get; internal set; }

            public IntradayDataItemDefinition Intraday { get; internal set; }

            public DataType Type { get { return _type ?? DataType.None; } set { _type = value; } }

            public DataSourceLabelInfo Label { get; internal set; }

            public IDictionary<string, string> ChartAttributes { get; internal set; }

            public TechnicalParametersDefinition TechnicalParameters { get; internal set; }

            /// <summary>
            /// Lists the element names of required parts that were never set, for the error message
            /// in ParseDataSourceDimensionElement. Fql and TechnicalParameters are not checked, so
            /// an fql child is optional. For example, a dimension whose children are only fql and
            /// type yields realtimefield, label and args; intraday is filled in during parsing.
            /// </summary>
            internal IEnumerable<string> MissingFields
            {
                get
                {
                    var missingFields = new List<string>();

                    if (RealTime == null)
                    {
                        missingFields.Add("realtimefield");
                    }

                    if (Intraday == null)
                    {
                        missingFields.Add("intraday");
                    }

                    if (_type == null)
                    {
                        missingFields.Add("type");
                    }

                    if (Label == null)
                    {
                        missingFields.Add("label");
                    }

                    if (ChartAttributes == null)
                    {
                        missingFields.Add("args");
                    }

                    return missingFields;
                }
            }
        }

        /// <summary>
        /// Parsing is eager: when the constructor returns, every public collection is populated,
        /// and any malformed input has already thrown from here.
        /// </summary>
        public IcsSeriesXmlParser(string xml, State state)
        {
            Contract.Requires(xml != null);
            Contract.Requires(state != null);

            Parse(xml, state);
        }

        /// <summary>
        /// Fresh collections are created before any reading, so the results reflect only this
        /// document.
        /// </summary>
        private void Parse(string xml, State state)
        {
            Contract.Requires(xml != null);
            Contract.Requires(state != null);

            _state = state;
            _axisGroups = new HashSet<string>();
            DataSources = new Dictionary<string, DataSourceDescriptor>();
            SeriesBehaviorsById = new Dictionary<string, SeriesBehavior>();
            SeriesBehaviorGroupsById = new Dictionary<string, SeriesBehaviorGroup>();
            SettingKeysById = new Dictionary<string, string>();

            // XPathDocument loads the whole text while it is constructed, so the reader is only
            // needed for that step.
            using (StringReader stringReader = new StringReader(xml))
            {
                XPathDocument xmlDoc = new XPathDocument(stringReader);
                XPathNavigator xpathNav = xmlDoc.CreateNavigator();

                // Must run first, because every later step consults _formatVersion.
                ParseVersionElement(xpathNav);
                // Fills SettingKeysById before the date source is parsed, because the date
                // source's fql and label settings are translated through it.
                ParseStateKeysElement(xpathNav);
                ParseDateSourceElement(xpathNav);
                // Regular data sources are parsed before calculation sources, because calculation
                // sources look up their transformed and referenced sources in DataSources.
                ParseDataSourcesElement(xpathNav);
                ParseCalculationDataSourcesElement(xpathNav);
                // Custom sources are added after the calculation sources, so calculation sources
                // cannot reference them.
                ParseCustomDataSources(xpathNav);
                // Series entries need DateSource and the filled DataSources. Series groups come
                // last because they look up series in SeriesBehaviorsById.
                ParseSeriesEntriesElement(xpathNav);
                ParseSeriesGroupsElement(xpathNav);
            }
        }

        /// <summary>
        /// A missing version element means format version 1, which enables none of the versioned
        /// features. A version value that is not an integer makes ValueAsInt throw.
        /// </summary>
        private void ParseVersionElement(XPathNavigator xpathNav)
        {
            XPathNavigator formatVersionNav = xpathNav.SelectSingleNode(ExpressionCache.FormatVersionPath);

            if (formatVersionNav == null)
            {
                _formatVersion = 1;
            }
            else
            {
                _formatVersion = formatVersionNav.ValueAsInt;
            }
        }

        /*
         * Update the state manager
         */
        public void ParseStateKeysElement(XPathNavigator xpathNav)
        {
            // Setting keys live under addseries/seriesentries. That element must exist, because
            // its navigator is passed on and used without a null check.
            XPathNavigator seriesEntriesNav = xpathNav.SelectSingleNode(ExpressionCache.SeriesEntriesPath);
            ParseSeriesPropsElement(seriesEntriesNav);
        }

        /// <summary>
        /// Produces the x dimension used by bare-fql series. A datesource element, when present, is
        /// parsed under the id 'date' with every required child enforced. Without one, a built-in
        /// date dimension is used, but only documents below version 3 may omit the element.
        /// </summary>
        public void ParseDateSourceElement(XPathNavigator xpathNav)
        {
            XPathNavigator dateSourceNav = xpathNav.SelectSingleNode(ExpressionCache.DateSourcePath);

            if (dateSourceNav != null)
            {
                _hasDateSource = true;

                DateSource = ParseDataSourceDimensionElement("date", dateSourceNav);
            }
            else
            {
                _hasDateSource = false;

                // The built-in default sets Fql with an unlimited cache time, RealTime, Type,
                // Label and ChartAttributes. Intraday and TechnicalParameters are not set here.
                DateSource = new DataSourceDimension
                {
                    Fql = new FqlDataItemDefinition("DATE_YYYYMMDD(varSD, varED, varFRQ);", TimeSpan.MaxValue),
                    RealTime = new RealTimeDataItemDefinition("LAST_DATE_1"),
                    Type = DataType.Date,
                    Label = new DataSourceLabelInfo("Date", false),
                    ChartAttributes = new Dictionary<string, string>
                    {
                        { Globals.FdsChartDefaultDateFormartAttribute.Key, Globals.FdsChartDefaultDateFormartAttribute.Value }
                    }
                };
            }

            // The check runs after the assignment, so at version 3 and above a missing datesource
            // throws even though DateSource has already been set to the default.
            if (!_hasDateSource && _formatVersion >= (int)FeatureVersion.DataSourceVersion)
            {
                throw new InvalidDataException("datesource element is required");
            }
        }

        /// <summary>
        /// Reads every addseries/datasources/datasource element, in document order, into
        /// DataSources.
        /// </summary>
        private void ParseDataSourcesElement(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.DataSourcePath);

            foreach (XPathNavigator iteratorNav in iterator)
            {
                DataSourceDescriptor dataSource = ParseDataSourceElement(iteratorNav);

                // An id already used by an earlier data source is rejected rather than
                // overwritten.
                if (DataSources.ContainsKey(dataSource.Definition.DataItemId))
                {
                    throw new InvalidDataException(
                        string.Format("Duplicate data source: '{0}'", dataSource.Definition.DataItemId)
                    );
                }

                DataSources[dataSource.Definition.DataItemId] = dataSource;
            }

            // The version gate runs after the loop, so in a document below version 3 a parse error
            // inside a data source is reported before this version error.
            if (DataSources.Count > 0 && _formatVersion < (int)FeatureVersion.DataSourceVersion)
            {
                throw new InvalidDataException(
                    string.Format("Data sources are only supported in version '{0}' and above", DataSourceVersion)
                );
            }
        }

        /// <summary>
        /// Builds a regular data source from its required id attribute and its element children.
        /// The x and y dimensions are required, while needsticker, fiscal and supportsticks are
        /// optional booleans. Technical parameters are appended as each dimension is met, so x's
        /// come before y's only if x comes first in the document.
        /// </summary>
        private DataSourceDescriptor ParseDataSourceElement(XPathNavigator xpathNav)
        {
            XPathNavigator dataSourceIdNode = xpathNav.SelectSingleNode(ExpressionCache.IdAttributePath);

            if (dataSourceIdNode == null)
            {
                throw new InvalidDataException("Data source 'id' attribute is required");
            }

            string dataSourceId = dataSourceIdNode.Value;

            DataSourceDimension xDimension = null;
            DataSourceDimension yDimension = null;
            bool? needsTicker = null;
            bool? isFiscal = null;
            bool? supportsTicks = null;
            List<string> fqlArgs = new List<string>();

            // Element names are matched exactly with Name, so a prefixed or differently cased
            // child falls through to the default case.
            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.Name)
                {
                    case "x":
                        xDimension = ParseDataSourceDimensionElement(dataSourceId, childNav);
                        foreach (string param in xDimension.TechnicalParameters.TechnicalParameters)
                        {
                            fqlArgs.Add(param);
                        }
                        break;
                    case "y":
                        yDimension = ParseDataSourceDimensionElement(dataSourceId, childNav);
                        foreach (string param in yDimension.TechnicalParameters.TechnicalParameters)
                        {
                            fqlArgs.Add(param);
                        }
                        break;
                    case "needsticker":
                        needsTicker = childNav.ValueAsBoolean;
                        break;
                    case "fiscal":
                        isFiscal = childNav.ValueAsBoolean;
                        break;
                    case "supportsticks":
                        supportsTicks = childNav.ValueAsBoolean;
                        break;
                    // Unknown children are skipped only from format version 14 (FutureVersion);
                    // earlier documents reject them.
                    default:
                        if (Supports(FeatureVersion.FutureVersion))
                        {
                            break;
                        }
                        throw new InvalidDataException(
                            string.Format("Invalid child '{0}' of data source '{1}'.", childNav.Name, dataSourceId)
                        );
                }
            }

            // Checked after the loop, so a data source missing either dimension fails here even if
            // every child it does have was valid.
            if (xDimension == null || yDimension == null)
            {
                throw new InvalidDataException(
                    string.Format("Data source '{0}' does not specify both 'x' and 'y' dimensions", dataSourceId)
                );
            }

            // From version 5, needsticker must be given on the data source itself. In older
            // documents a missing value falls back to true below.
            if (!needsTicker.HasValue && Supports(FeatureVersion.SeriesDefinedFormulaPropertiesDeprecatedVersion))
            {
                throw new InvalidDataException("Data source 'needsticker' attribute is required");
            }

            if (!isFiscal.HasValue)
            {
                bool requireValue = Supports(FeatureVersion.SeriesDefinedFormulaPropertiesDeprecatedVersion);
            }

            // When neither dimension has an fql child, the shared no-op definitions are used
            // instead of a pair of null definitions.
            var fdsDataItemDefinitions = (xDimension.Fql != null || yDimension.Fql != null)
                ? new FqlDataItemDefinitions(xDimension.Fql, yDimension.Fql)
                : FqlDataItemDefinitions.NoopFqlDataItemDefinitions;

            // Absent flags take these defaults: needsticker true, fiscal false and supportsticks
            // true. The chart info carries each dimension's label and chart attributes.
            var dataSourceDescriptor = new DataSourceDescriptor(
                new DataItemDefinition(
                    dataSourceId,
                    fdsDataItemDefinitions,
                    new RealTimeDataItemDefinitions(xDimension.RealTime, yDimension.RealTime),
                    new IntradayDataItemDefinitions(xDimension.Intraday, yDimension.Intraday),
                    new DataTypes(xDimension.Type, yDimension.Type),
                    needsTicker ?? true,
                    isFiscal ?? false,
                    supportsTicks ?? true,
                    fqlArgs),
                new FdsChartInfo(
                    xDimension.Label,
                    yDimension.Label,
                    xDimension.ChartAttributes,
                    yDimension.ChartAttributes));

            return dataSourceDescriptor;
        }

        /// <summary>
        /// Reads one dimension element from its fql, realtimefield, intraday, type, label and args
        /// children. The setting keys used by fql and label are collected as technical parameters.
        /// When ignoreMissing is false, a dimension lacking any field that MissingFields checks
        /// throws; custom data sources pass true so their dimensions may be partial.
        /// </summary>
        private DataSourceDimension ParseDataSourceDimensionElement(string dataSourceId, XPathNavigator xpathNav, bool ignoreMissing = false)
        {
            DataSourceDimension dimension = new DataSourceDimension();
            List<string> techParams = new List<string>();

            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.Name)
                {
                    // An fql element with no children is ignored and leaves Fql null. Otherwise
                    // each argument of the formatted string is translated through SettingKeysById
                    // and recorded. An argument with no entry in that map throws
                    // KeyNotFoundException.
                    case "fql":
                        if (childNav.HasChildren)
                        {
                            StringFormat formattedString = ParseFormattedStringElement(childNav);
                            foreach (string arg in formattedString.Arguments)
                            {
                                techParams.Add(SettingKeysById[arg]);
                            }
                            string fql = ResolveString(formattedString);
                            XPathNavigator cacheTimeAttrNav = childNav.SelectSingleNode(ExpressionCache.CacheTimeAttributePath);
                            // Without a cachetime attribute the fql result gets TimeSpan.MaxValue.
                            // The attribute is in seconds, so cachetime="300" gives five minutes.
                            TimeSpan cacheTime = TimeSpan.MaxValue;

                            if (cacheTimeAttrNav != null)
                            {
                                cacheTime = TimeSpan.FromSeconds(cacheTimeAttrNav.ValueAsInt);
                            }

                            dimension.Fql = new FqlDataItemDefinition(fql, cacheTime);
                        }
                        break;
                    case "realtimefield":
                        dimension.RealTime = new RealTimeDataItemDefinition(childNav.Value);
                        break;
                    case "intraday":
                        var intradayDataItem = ParseIntradayDataItem(childNav);
                        dimension.Intraday = intradayDataItem;
                        break;
                    case "type":
                        DataType dataType;
                        // Matches DataType member names without regard to case, so 'float' and
                        // 'Float' both parse. Any other value throws, naming the dimension element
                        // (x, y or datesource) that held it.
                        if (!Enum.TryParse(childNav.Value, true, out dataType))
                        {
                            throw new InvalidDataException(string.Format(
                                "Unknown data type of '{0}' dimension of data source '{1}': '{2}'",
                                xpathNav.Name,
                                dataSourceId,
                                childNav.Value)
                            );
                        }
                        dimension.Type = dataType;
                        break;
                    case "label":
                        // The isfql attribute is mandatory and is stored with the resolved label
                        // text in DataSourceLabelInfo. Label settings are added to the technical
                        // parameters just as fql settings are.
                        var isFqlAttr = childNav.SelectSingleNode(ExpressionCache.IsFqlAttributePath);
                        if (isFqlAttr == null)
                        {
                            throw new InvalidDataException(string.Format(
                                "The 'isfql' attribute is required on the '{0}' dimension of data source '{1}'",
                                xpathNav.Name,
                                dataSourceId)
                            );
                        }
                        bool isFql = isFqlAttr.ValueAsBoolean;
                        StringFormat formattedString2 = ParseFormattedStringElement(childNav);
                        foreach (string arg in formattedString2.Arguments)
                        {
                            techParams.Add(SettingKeysById[arg]);
                        }
                        string label = ResolveString(formattedString2);
                        dimension.Label = new DataSourceLabelInfo(label, isFql);
                        break;
                    case "args":
                        dimension.ChartAttributes = ParseArgsElement(childNav);
                        break;
                    default:
                        if (Supports(FeatureVersion.FutureVersion))
                        {
                            break;
                        }
                        throw new InvalidDataException(string.Format(
                            "Invalid child '{0}' of the '{1}' dimension of data source '{2}'",
                            childNav.Name,
                            xpathNav.Name,
                            dataSourceId)
                        );
                }
                // When the intraday element is missing it gets filled in with empty strings.
                if (dimension.Intraday == null)
                {
                    dimension.Intraday = new IntradayDataItemDefinition(string.Empty, string.Empty);
                }
            }

            // Custom data sources skip this check. Regular and date dimensions throw with every
            // missing child joined by commas, for example 'realtimefield,label,args'.
            var missing = dimension.MissingFields;
            if (!ignoreMissing && missing.Any())
            {
                throw new InvalidDataException(string.Format(
                    "The '{0}' dimension of data source '{1}' is missing required children: '{2}'",
                    xpathNav.Name,
                    dataSourceId,
                    string.Join(",", missing))
                );
            }
            // Technical parameters follow child order, so an fql element placed before a label
            // contributes its settings first.
            dimension.TechnicalParameters = new TechnicalParametersDefinition(techParams);
            return dimension;
        }

        /// <summary>
        /// Works like ParseDataSourcesElement but for calculation sources. It shares the
        /// DataSources map and its duplicate check, and any calculation source requires format
        /// version 11, which is checked after all of them are parsed.
        /// </summary>
        private void ParseCalculationDataSourcesElement(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.CalculationDataSourcePath);

            bool found = false;

            foreach (XPathNavigator iteratorNav in iterator)
            {
                DataSourceDescriptor dataSource = ParseCalculationDataSourceElement(iteratorNav);
                found = true;

                if (DataSources.ContainsKey(dataSource.Definition.DataItemId))
                {
                    throw new InvalidDataException(
                        string.Format("Duplicate data source: '{0}'", dataSource.Definition.DataItemId)
                    );
                }

                DataSources[dataSource.Definition.DataItemId] = dataSource;
            }

            if (found && _formatVersion < (int)FeatureVersion.CalculationDataSourceDefinition)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Calculation data sources are only supported in version '{0}' and above",
                        (int)FeatureVersion.CalculationDataSourceDefinition));
            }
        }

        /// <summary>
        /// Builds a calculation source from its id attribute and its required args, transformation,
        /// intraday and historical children. Only the first missing part, in that order, is named
        /// in the error. The chart info is borrowed from the data source named as the historical
        /// transformed source.
        /// </summary>
        private DataSourceDescriptor ParseCalculationDataSourceElement(XPathNavigator xpathNav)
        {
            var idNode = xpathNav.SelectSingleNode(ExpressionCache.IdAttributePath);

            if (idNode == null)
            {
                throw new InvalidDataException("Calculation data source 'id' attribute is required");
            }

            string id = idNode.Value;

            IDictionary<string, string> args = null;
            TransformationDefinition transformation = null;
            CalculationIntradayDefinition intraday = null;
            CalculationHistoricalDefinition historical = null;

            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.Name)
                {
                    case "args":
                        // Each arg's formatted string is resolved through SettingKeysById into
                        // plain text and keyed by the arg's key attribute.
                        args = ParseFormatedArgs(childNav).ToDictionary(x => x.Key, x => ResolveString(x.Value));
                        break;
                    case "transformation":
                        transformation = ParseTransformationDefinitionElement(childNav);
                        break;
                    case "intraday":
                        intraday = ParseIntradayElement(childNav, id);
                        break;
                    case "historical":
                        historical = ParseHistoricalElement(childNav, id);
                        break;
                    default:
                        if (Supports(FeatureVersion.FutureVersion))
                        {
                            break;
                        }
                        throw new InvalidDataException(
                            String.Format("Invalid child '{0}' of the calculation data source {1}'", childNav.Name, id)
                        );
                }
            }

            string missing = null;

            if (args == null)
            {
                missing = "args";
            }
            else if (transformation == null)
            {
                missing = "transformation";
            }
            else if (intraday == null)
            {
                missing = "intraday";
            }
            else if (historical == null)
            {
                missing = "historical";
            }

            if (!String.IsNullOrEmpty(missing))
            {
                throw new InvalidDataException(String.Format("Attribute {0} is missing for calculation data source {1}", missing, id));
            }

            // The descriptor of the transformed source is fetched again so that its ChartInfo can
            // be reused for this calculation source.
            var transormedDefinition = historical.TransformedDefinition.DataItemId;

            DataSourceDescriptor availableDataSource;

            if (!DataSources.TryGetValue(transormedDefinition, out availableDataSource))
            {
                throw new InvalidDataException(String.Format("Data source id {0} is not defined", transormedDefinition));
            }

            FdsChartInfo chartInfo = availableDataSource.ChartInfo;

            DataSourceDescriptor dataSourceDescriptor = new DataSourceDescriptor(
                new CalculationDataItemDefinition(
                    id,
                    transformation,
                    args,
                    intraday,
                    historical
                ),
                chartInfo
            );

            return dataSourceDescriptor;
        }

        /// <summary>
        /// Custom sources come last among the data sources and require format version 13. They
        /// share the DataSources map and its duplicate-id check.
        /// </summary>
        private void ParseCustomDataSources(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.CustomDataSourcePath);

            bool found = false;

            foreach(XPathNavigator iteratorNav in iterator)
            {
                var dataSource = ParseCustomDataSourceElement(iteratorNav);
                found = true;

                if (DataSources.ContainsKey(dataSource.Definition.DataItemId))
                {
                    throw new InvalidDataException(
                            string.Format("Duplicate data source: '{0}'", dataSource.Definition.DataItemId)
                        );
                }

                DataSources[dataSource.Definition.DataItemId] = dataSource;
            }

            if (found && _formatVersion < (int)FeatureVersion.CustomDataSourceDefinition)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Custom data sources are only supported in version '{0}' and above",
                        (int)FeatureVersion.CustomDataSourceDefinition));
            }
        }

        /// <summary>
        /// Requires id and type attributes, each read through GetAttributeOrThrow. The x and y
        /// children are parsed with ignoreMissing, so they need only carry what the chart info
        /// uses, and any other child is skipped without a version check. CustomDataSourceFactory
        /// builds the definition from the type string.
        /// </summary>
        private DataSourceDescriptor ParseCustomDataSourceElement(XPathNavigator xpathNav)
        {   
            var dataSourceId = IcsSeriesXmlParser.GetAttributeOrThrow(xpathNav, ExpressionCache.IdAttributePath);
            var dataSourceType = IcsSeriesXmlParser.GetAttributeOrThrow(xpathNav, ExpressionCache.TypeAttributePath);

            IDictionary<string, string> args = new Dictionary<string, string>();

            DataSourceDimension xDimension = null;
            DataSourceDimension yDimension = null;

            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.Name)
                {
                    case "x":
                        xDimension = ParseDataSourceDimensionElement(dataSourceId, childNav, ignoreMissing: true);
                        break;
                    case "y":
                        yDimension = ParseDataSourceDimensionElement(dataSourceId, childNav, ignoreMissing: true);
                        break;
                }
            }

            // Both dimensions are still required, because their labels and chart attributes make
            // up the FdsChartInfo.
            if (xDimension == null || yDimension == null)
            {
                throw new InvalidDataException(
                    string.Format("Data source '{0}' does not specify both 'x' and 'y' dimensions (required for FdsChartInfo)", dataSourceId)
                );
            }

            var dataSourceDescriptor =
                new DataSourceDescriptor(
                    CustomDataSourceFactory.CreateDataItemDefinition(dataSourceType, dataSourceId, args),
                    new FdsChartInfo(xDimension.Label, yDimension.Label, xDimension.ChartAttributes, yDimension.ChartAttributes));

            return dataSourceDescriptor;
        }

        /// <summary>
        /// Reads a transformation's id and optional args. Each arg's settings become technical
        /// parameters, and the args are then resolved into plain strings keyed by arg key. Without
        /// an args child, both collections stay empty.
        /// </summary>
        private TransformationDefinition ParseTransformationDefinitionElement(XPathNavigator xpathNav)
        {
            XPathNavigator transformationIdNode = xpathNav.SelectSingleNode(ExpressionCache.IdAttributePath);

            if (transformationIdNode == null)
            {
                throw new InvalidDataException("Calculation data source 'id' attribute is required");
            }

            string id = transformationIdNode.Value;

            IDictionary<string, StringFormat> args = new Dictionary<string, StringFormat>();
            List<string> techParams = new List<string>();

            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.Name)
                {
                    case "args":
                        args = ParseFormatedArgs(childNav);
                        foreach(var arg in args)
                        {
                            foreach(var techArg in arg.Value.Arguments)
                            {
                                techParams.Add(SettingKeysById[techArg]);
                            }
                        }

                        break;
                    default:
                        if (Supports(FeatureVersion.FutureVersion))
                        {
                            break;
                        }
                        throw new InvalidDataException(
                            String.Format("Invalid child '{0}' of transformation {1}'", childNav.Name, id)
                        );
                }
            }

            var formattedArgs = args.ToDictionary(x => x.Key, x => ResolveString(x.Value));

            var transformationDefinition = new TransformationDefinition(id, formattedArgs, techParams);

            return transformationDefinition;
        }

        /// <summary>
        /// The intraday part needs a datasourcecollection element. Each datasource inside it must
        /// name an already-defined data source by id and give a key.
        /// </summary>
        private CalculationIntradayDefinition ParseIntradayElement(XPathNavigator xpathNav, string id)
        {
            var datasourceCollection = xpathNav.SelectSingleNode(ExpressionCache.DataSourceCollectionPath);

            if (datasourceCollection == null)
            {
                throw new InvalidDataException(String.Format("The intraday part of {0} needs data source collection.", id));
            }

            var datasourceIterator = datasourceCollection.Select(ExpressionCache.SingleDataSourcePath);
            var dataItemDefintions = ParseDataItemDefintionsFromDataSourceList(datasourceIterator, id);
            var intraday = new CalculationIntradayDefinition(dataItemDefintions);

            return intraday;
        }

        /// <summary>
        /// The historical part needs a datasourcecollection holding two elements: a transformed
        /// element with one regular data source, and a nontransformed element listing further
        /// sources by id and key.
        /// </summary>
        private CalculationHistoricalDefinition ParseHistoricalElement(XPathNavigator xpathNav, string id)
        {
            var datasourceCollection = xpathNav.SelectSingleNode(ExpressionCache.DataSourceCollectionPath);

            if (datasourceCollection == null)
            {
                throw new InvalidDataException(String.Format("The historical part of {0} needs data source collection.", id));
            }

            var transformedCollection = datasourceCollection.SelectSingleNode(ExpressionCache.TransformedDataSourcesPath);

            if (transformedCollection == null)
            {
                throw new InvalidDataException(String.Format("The historical part of {0} needs transformed definition.", id));
            }

            var transformedDefinition = ParseTransformedDataItemDefintionElement(transformedCollection, id);

            var nonTransformedCollection = datasourceCollection.SelectSingleNode(ExpressionCache.NonTransformedDataSourcesPath);

            if (nonTransformedCollection == null)
            {
                throw new InvalidDataException(String.Format("The historical part of {0} needs non-transformed definition.", id));
            }

            var nonTransformedIterator = nonTransformedCollection.Select(ExpressionCache.SingleDataSourcePath);
            var dataItemDefintions = ParseDataItemDefintionsFromDataSourceList(nonTransformedIterator, id);

            var historical = new CalculationHistoricalDefinition(transformedDefinition, dataItemDefintions);

            return historical;
        }

        /// <summary>
        /// Maps each listed datasource's key attribute to the definition of the data source it
        /// names by id. Referenced ids must already be in DataSources, which at this point holds
        /// regular sources plus calculation sources that appear earlier in the document. A key
        /// repeated within one list makes Dictionary.Add throw ArgumentException.
        /// </summary>
        private IDictionary<string, DefinitionInfo> ParseDataItemDefintionsFromDataSourceList(XPathNodeIterator iterator, string id)
        {
            var defintions = new Dictionary<string, DefinitionInfo>();

            foreach (XPathNavigator iteratorNav in iterator)
            {
                var idNav = iteratorNav.SelectSingleNode(ExpressionCache.IdAttributePath);

                if (idNav == null)
                {
                    throw new InvalidDataException(String.Format("Data source in definition of {0} needs id.", id));
                }

                var keyNav = iteratorNav.SelectSingleNode(ExpressionCache.KeyAttributePath);

                if (keyNav == null)
                {
                    throw new InvalidDataException(String.Format("Data source in defintion of {0} needs key", id));
                }

                string dataSourceId = idNav.Value;

                DataSourceDescriptor availableDataSource;

                if (!DataSources.TryGetValue(dataSourceId, out availableDataSource))
                {
                    throw new InvalidDataException(
                        String.Format("Data source {0} referenced in definition {1} cannot be found.", dataSourceId, id)
                    );
                }

                var definitionInfo = new DefinitionInfo(availableDataSource.Definition);

                defintions.Add(keyNav.Value, definitionInfo);
            }

            return defintions;
        }

        /// <summary>
        /// Only the first datasource under transformed is read. Its definition must be a
        /// DataItemDefinition: for any other definition type the as cast yields null and the method
        /// throws.
        /// </summary>
        private DataItemDefinition ParseTransformedDataItemDefintionElement(XPathNavigator transformed, string id)
        {
            var transformedDataSource = transformed.SelectSingleNode(ExpressionCache.SingleDataSourcePath);

            if (transformedDataSource == null)
            {
                throw new InvalidDataException(String.Format("Historical transfored definition of {0} needs a data source", id));
            }

            var iteratorNav = transformedDataSource.SelectSingleNode(ExpressionCache.IdAttributePath);

            if (iteratorNav == null)
            {
                throw new InvalidDataException(String.Format("Transformed historical data source in definition of {0} needs id.", id));
            }

            string dataSourceId = iteratorNav.Value;

            DataSourceDescriptor availableDataSource;

            if (!DataSources.TryGetValue(iteratorNav.Value, out availableDataSource))
            {
                throw new InvalidDataException(
                    String.Format("transfomred data source {0} referenced in definition {1} cannot be found.", dataSourceId, id)
                );
            }

            DataItemDefinition dataItemDefinition = availableDataSource.Definition as DataItemDefinition;
            if (dataItemDefinition == null)
            {
                throw new InvalidDataException(
                    String.Format("Transformed data definition {0} in {1} should only be regular data source.", dataSourceId, id)
                );
            }
            return dataItemDefinition;
        }

        /// <summary>
        /// Defaults are read before the series, because ParseSeriesElement copies them into each
        /// series and ParseSeriesDrawStylesElement prepends the default draw styles.
        /// </summary>
        private void ParseSeriesEntriesElement(XPathNavigator xpathNav)
        {
            XPathNavigator seriesEntriesNav = xpathNav.SelectSingleNode(ExpressionCache.SeriesEntriesPath);

            ParseSeriesDefaultsElement(seriesEntriesNav);
            ParseSeriesElements(seriesEntriesNav);
        }

        /// <summary>
        /// Both seriesdefaults/drawstyles and seriesdefaults/stats must be present, because their
        /// navigators are used without null checks. An empty element gives an empty list.
        /// </summary>
        private void ParseSeriesDefaultsElement(XPathNavigator xpathNav)
        {
            XPathNavigator seriesDrawStyleNav = xpathNav.SelectSingleNode(ExpressionCache.DefaultDrawStylePath);
            _defaultSeriesDrawStyleIds = ParseDrawStyleIdElementText(seriesDrawStyleNav.Value);

            XPathNavigator seriesStatsNav = xpathNav.SelectSingleNode(ExpressionCache.DefaultSeriesStatsPath);
            _defaultSeriesStats = ParseStatsElementText(seriesStatsNav.Value);
        }

        /// <summary>
        /// Each seriesprops/prop needs id and key children. A repeated id overwrites the earlier
        /// key.
        /// </summary>
        private void ParseSeriesPropsElement(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.SeriesPropsPath);

            foreach (XPathNavigator iteratorNav in iterator)
            {
                string id = iteratorNav.SelectSingleNode(ExpressionCache.IdPath).Value;
                string key = iteratorNav.SelectSingleNode(ExpressionCache.KeyPath).Value;

                SettingKeysById[id] = key;
            }
        }

        /// <summary>
        /// Series are stored by id, and a repeated id replaces the earlier series.
        /// </summary>
        private void ParseSeriesElements(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.SeriesPath);

            foreach (XPathNavigator iteratorNav in iterator)
            {
                SeriesBehavior series = ParseSeriesElement(iteratorNav);

                SeriesBehaviorsById[series.Id] = series;

                string axisGroup = series.AxisGroupName;

                if (!string.IsNullOrEmpty(axisGroup))
                {
                    _axisGroups.Add(axisGroup);
                }
            }
        }

        /// <summary>
        /// Builds one SeriesBehavior. Its data sources come from a datagroup that references
        /// defined data sources, or, when there is none, from one data source built from the
        /// series' own fql with DateSource as its x dimension. Optional flag and attribute children
        /// are then applied on top of the defaults.
        /// </summary>
        private SeriesBehavior ParseSeriesElement(XPathNavigator xpathNav)
        {
            // The id and menutitle children are required; a missing one causes a null dereference.
            string id = xpathNav.SelectSingleNode(ExpressionCache.IdPath).Value;
            StringFormat menuTitleFormat = ParseFormattedStringElement(xpathNav.SelectSingleNode(ExpressionCache.MenuTitlePath));
            string menuTitle = ResolveString(menuTitleFormat);

            // Each setting referenced in the menu title is mapped from its setting key to the
            // value that TryResolveTechnicalParameters writes to substitute; the returned boolean
            // is not consulted. A title that uses the same setting twice makes Add throw
            // ArgumentException.
            IDictionary<string, string> technicalParameters = new Dictionary<string, string>();
            var controllerState = new ControllerStateWrapper(_state, SettingKeysById);
            foreach (var arg in menuTitleFormat.Arguments)
            {
                string substitute;
                controllerState.TryResolveTechnicalParameters(this.SettingKeysById[arg], out substitute);
                technicalParameters.Add(this.SettingKeysById[arg], substitute);
            }

            // The resolved title is then rewritten with these substitutions by the shared data
            // utility.
            menuTitle = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(technicalParameters, menuTitle);

            string shortName = null;
            XPathNavigator shortNameNav = xpathNav.SelectSingleNode(ExpressionCache.ShortNamePath);
            if (shortNameNav != null)
            {
                StringFormat shortNameFormat = ParseFormattedStringElement(shortNameNav);
                shortName = ResolveString(shortNameFormat);
            }

            string labelFql = null;
            XPathNavigator labelFqlNav = xpathNav.SelectSingleNode(ExpressionCache.LabelFqlPath);
            if (labelFqlNav != null)
            {
                StringFormat labelFqlFormat = ParseFormattedStringElement(labelFqlNav);
                labelFql = ResolveString(labelFqlFormat);
            }

            // cachetime is in whole seconds, so 90 becomes 1 minute 30 seconds. Without it, the
            // bare-fql data source below caches for TimeSpan.MaxValue.
            TimeSpan? cacheTime = null;
            XPathNavigator cacheTimeNav = xpathNav.SelectSingleNode(ExpressionCache.CacheTimePath);
            if (cacheTimeNav != null)
            {
                int cacheSeconds = cacheTimeNav.ValueAsInt;
                cacheTime = new TimeSpan(0, 0, cacheSeconds);
            }

            var dataGroupNav = xpathNav.SelectSingleNode(ExpressionCache.DataGroupPath);

            List<DataSourceReference> refs;

            // A datagroup needs format version 3 or higher. From version 5, a series-level
            // needsticker is also rejected here, and the message points to the data source
            // instead.
            if (dataGroupNav != null)
            {
                if (_formatVersion < DataSourceVersion)
                {
                    throw new InvalidDataException(
                        String.Format(
                            "Data source references are only supported in version '{0}' and above",
                            DataSourceVersion)
                    );
                }

                if (xpathNav.SelectSingleNode(ExpressionCache.NeedsTickerPath) != null &&
                    Supports(FeatureVersion.SeriesDefinedFormulaPropertiesDeprecatedVersion))
                {
                    throw new InvalidDataException(
                        string.Format("Property '{0}' definition for the series are not supported as of version '{1}' and above. Specify at the appropriate date source.",
                                      ExpressionCache.NeedsTickerPath.Expression,
                                      FeatureVersion.SeriesDefinedFormulaPropertiesDeprecatedVersion.ToString("D")
                        )
                    );
                }

                if (xpathNav.SelectSingleNode(ExpressionCache.FiscalPath) != null)
                {
                    bool requireValue = Supports(FeatureVersion.SeriesDefinedFormulaPropertiesDeprecatedVersion);
                }

                refs = ParseDataGroupElement(id, dataGroupNav);
            }
            else
            {
                // In the bare-fql form the fql child is required and its settings become the
                // technical parameters. The data source built here takes the series id as its id
                // and is not added to DataSources.
                List<string> fqlArgs = new List<string>();
                StringFormat fqlFormat = ParseFormattedStringElement(xpathNav.SelectSingleNode(ExpressionCache.FqlPath));
                foreach (string arg in fqlFormat.Arguments)
                {
                    fqlArgs.Add(this.SettingKeysById[arg]);
                }

                string fql = ResolveString(fqlFormat);

                var fieldNameNav = xpathNav.SelectSingleNode(ExpressionCache.FieldNamePath);

                string fieldName = fieldNameNav == null ? string.Empty : fieldNameNav.Value;

                // The y-axis label uses labelfql first, then shortname, then the resolved menu
                // title. It is flagged as FQL only when labelfql supplied it.
                string title = (labelFql ?? shortName ?? menuTitle);
                bool isLabelFql = labelFql != null;

                var needsTickerNav = xpathNav.SelectSingleNode(ExpressionCache.NeedsTickerPath);
                // needsticker defaults to true and fiscal defaults to false when those children
                // are absent.
                bool needsTicker = needsTickerNav == null || needsTickerNav.ValueAsBoolean;
                var fiscalNav = xpathNav.SelectSingleNode(ExpressionCache.FiscalPath);
                bool isFiscal = fiscalNav != null && fiscalNav.ValueAsBoolean;

                // The x axis comes entirely from DateSource: fql, real-time field, type, label and
                // chart attributes. The y axis is a float series with the series fql, its
                // fieldname (empty when absent) and the default value data format. Intraday is
                // empty and supportsticks is true.
                DataSourceDescriptor dataSource = new DataSourceDescriptor(
                    new DataItemDefinition(
                        id,
                        new FqlDataItemDefinitions(DateSource.Fql, new FqlDataItemDefinition(fql, cacheTime ?? TimeSpan.MaxValue)),
                        new RealTimeDataItemDefinitions(DateSource.RealTime, new RealTimeDataItemDefinition(fieldName)),
                        IntradayDataItemDefinitions.Empty,
                        new DataTypes(DateSource.Type, DataType.Float),
                        needsTicker,
                        isFiscal,
                        true,
                        fqlArgs
                        ),
                    new FdsChartInfo(
                        DateSource.Label,
                        new DataSourceLabelInfo(title, isLabelFql),
                        DateSource.ChartAttributes,
                        new List<KeyValuePair<string, string>>
                        {
                            Globals.FdsChartDefaultValueDataFormatAttribute
                        }
                       )
                );

                // The single reference is built primary, shown and not optional, with the
                // Line→Value role, to meet the reference invariants checked next.
                Dictionary<string, string> roles = new Dictionary<string, string>
                {
                    { LineDrawStyleRole.Key, LineDrawStyleRole.Value }
                };

                var reference = new DataSourceReference(dataSource, true, true, false, roles, false);

                refs = new List<DataSourceReference> { reference };
            }

            // This check applies to references from both the datagroup form and the bare-fql form.
            AssertDataSourceReferencesInvariants(id, refs);

            // InjectDynamicSources returns the series that is kept, so every property set after it
            // lands on the returned instance.
            SeriesBehavior series = new SeriesBehavior(id, menuTitle, refs);
            // create dynamic data sources
            series = series.InjectDynamicSources();

            // Defaults are assigned before the child loop, so a drawstyles or stats child replaces
            // them.
            series.DrawStyleIds = _defaultSeriesDrawStyleIds;
            series.DefaultStats = _defaultSeriesStats;

            // shortname and labelfql override the label only when they are present.
            if (shortName != null)
            {
                series.Label = shortName;
            }

            if (labelFql != null)
            {
                series.LabelFqlExpression = labelFql;
            }

            // Applies optional children by local name. Boolean children are read with
            // ValueAsBoolean, so values other than XML booleans such as true, false, 1 or 0 throw.
            // A switch selects by value, not position, so the cases listed after default are still
            // matched and skip children already read earlier in this method.
            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                switch (childNav.LocalName)
                {
                    case "compare":
                        series.CanBeCompared = childNav.ValueAsBoolean;
                        break;
                    case "hide":
                        series.IsHidden = childNav.ValueAsBoolean;
                        break;
                    case "index":
                        series.CanBeIndexed = childNav.ValueAsBoolean;
                        break;
                    case "relative":
                        series.CanBeRelative = childNav.ValueAsBoolean;
                        break;
                    case "divide":
                        series.UseDivideRelativeCalcOverride = childNav.ValueAsBoolean;
                        break;
                    case "defaultfrequency":
                        series.DefaultFrequency = childNav.Value;
                        break;
                    case "axisgroup":
                        series.AxisGroupName = childNav.Value;
                        break;
                    case "args":
                        series.FdsChartAttributes = ParseArgsElement(childNav);
                        break;
                    case "drawstyles":
                        series.DrawStyleIds = ParseSeriesDrawStylesElement(childNav);
                        break;
                    case "stats":
                        series.DefaultStats = ParseStatsElement(childNav);
                        break;
                    case "synonyms":
                        // Splits on commas only, without trimming or dropping empty entries, so
                        // 'a, b' gives 'a' and ' b'.
                        series.Synonyms = childNav.Value.Split(',');
                        break;
                    case "compositeweight":
                        series.SupportsCompositeWeightings = childNav.ValueAsBoolean;
                        break;
                    case "compositereturn":
                        series.SupportsCompositeReturns = childNav.ValueAsBoolean;
                        break;
                    case "supportsannotations":
                        series.SupportsAnnotations = childNav.ValueAsBoolean;
                        break;
                    case "removable":
                        series.Removable = childNav.ValueAsBoolean;
                        break;
                    case "supportsperiod":
                        series.SupportsPeriod = childNav.ValueAsBoolean;
                        break;
                    case "supportsyaxis":
                        series.SupportsYAxis = childNav.ValueAsBoolean;
                        break;
                    case "tooltips":
                        string tooltipHeader, tooltipIdSeries, multipleIdTooltipSeries;
                        ParseTooltips(childNav.SelectChildren(XPathNodeType.Element), out tooltipHeader, out tooltipIdSeries, out multipleIdTooltipSeries);
                        series.TooltipHeader = tooltipHeader;
                        series.TooltipSeries = tooltipIdSeries;
                        series.MultipleIdentifierTooltipSeries = multipleIdTooltipSeries;
                        break;
                    case "multipleidlabelmask":
                        series.MultipleIdentifierLabelMask = childNav.Value;
                        break;
                    case "usermodifieddatamode":
                        series.UserCanModifyDataModeSettings = childNav.ValueAsBoolean;
                        break;
                    // Unknown children are tolerated from version 14; below that they throw.
                    default:
                        if (Supports(FeatureVersion.FutureVersion))
                        {
                            break;
                        }
                        throw new InvalidDataException(
                            string.Format("Unhandled series element: '{0}'", childNav.LocalName)
                        );
                    case "id":
                    case "menutitle":
                    case "fieldname":
                    case "shortname":
                    case "cachetime":
                    case "datagroup":
                    case "fql":
                    case "labelfql":
                    case "realtime":
                    case "needsticker":
                    case "fiscal":
                        break; // these are handled at a different level
                }
            }

            return series;
        }

        /// <summary>
        /// Reads the header, series and multipleidseries children. Any that is absent stays an
        /// empty string, and other children are ignored.
        /// </summary>
        private void ParseTooltips(XPathNodeIterator tooltipChildren, out string tooltipHeader, out string tooltipIdSeries, out string tooltipMultipleIdSeries)
        {
            tooltipHeader = string.Empty;
            tooltipIdSeries = string.Empty;
            tooltipMultipleIdSeries = string.Empty;

            foreach (XPathNavigator childNav in tooltipChildren)
            {
                switch (childNav.LocalName)
                {
                    case "header":
                        tooltipHeader = childNav.Value;
                        break;
                    case "series":
                        tooltipIdSeries = childNav.Value;
                        break;
                    case "multipleidseries":
                        tooltipMultipleIdSeries = childNav.Value;
                        break;
                }
            }
        }

        /// <summary>
        /// A reportviewinfo element requires both the isshown and isoptional attributes. Neither
        /// value is read until both have been found.
        /// </summary>
        private void ParseReportViewInfo(XPathNavigator reportViewInfoNav, string seriesId, out bool isReportViewOptional, out bool isShownInReportView)
        {
            XPathNavigator isShownInReportViewNav = reportViewInfoNav.SelectSingleNode(ExpressionCache.IsShownInReportViewAttributePath);
            if (isShownInReportViewNav == null)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Data source reference in series '{0}' is missing the required 'isshown' attribute",
                        seriesId
                    )
                );
            }

            XPathNavigator isReportViewOptionalNav = reportViewInfoNav.SelectSingleNode(ExpressionCache.IsReportViewOptionalAttributePath);
            if (isReportViewOptionalNav == null)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Data source reference in series '{0}' is missing the required 'isoptional' attribute",
                        seriesId
                    )
                );
            }

            isShownInReportView = isShownInReportViewNav.ValueAsBoolean;
            isReportViewOptional = isReportViewOptionalNav.ValueAsBoolean;
        }

        /// <summary>
        /// Builds one reference per datasource child. Report-view info is all or nothing within a
        /// datagroup: once one reference has reportviewinfo every other must too; otherwise all use
        /// the defaults of shown and not optional. For example, a reference without it followed by
        /// one with it throws at the second, and so does the reverse order.
        /// </summary>
        private List<DataSourceReference> ParseDataGroupElement(string seriesId, XPathNavigator xpathNav)
        {
            List<DataSourceReference> refs = new List<DataSourceReference>();
            
            bool useDefaults = false;
            bool hasNonDefaultUsages = false;

            foreach (XPathNavigator childNav in xpathNav.SelectChildren(XPathNodeType.Element))
            {
                // Only datasource children are allowed in a datagroup, whatever the format
                // version.
                if (childNav.Name != "datasource")
                {
                    throw new InvalidDataException(
                        string.Format(
                            "Child '{0}' of datagroup element in series '{1}' is unexpected",
                            childNav.Name,
                            seriesId
                        )
                    );
                }

                XPathNavigator refIdNav = childNav.SelectSingleNode(ExpressionCache.IdAttributePath);
                if (refIdNav == null)
                {
                    throw new InvalidDataException(
                        string.Format(
                            "Data source reference in series '{0}' is missing the required 'id' attribute",
                             seriesId
                        )
                    );
                }
                string dataSourceId = refIdNav.Value;

                XPathNavigator isPrimaryNav = childNav.SelectSingleNode(ExpressionCache.IsPrimaryAttributePath);
                if (isPrimaryNav == null)
                {
                    throw new InvalidDataException(
                        string.Format(
                            "Data source reference in series '{0}' is missing the required 'isprimary' attribute",
                            seriesId
                        )
                    );
                }
                // isprimary is required on every reference. AssertDataSourceReferencesInvariants
                // later checks that exactly one reference is primary.
                bool isPrimary = isPrimaryNav.ValueAsBoolean;

                bool isReportViewOptional = false;
                bool isReportViewShown = true;
                XPathNavigator reportViewInfoNav = childNav.SelectSingleNode(ExpressionCache.ReportViewInfoPath);
                if (reportViewInfoNav != null)
                {
                    hasNonDefaultUsages = true;
                    if (useDefaults)
                    {
                        throw new InvalidDataException(
                            string.Format(
                                "Data source reference in series '{0}' is missing the required ReportViewInfo element",
                                seriesId
                            )
                        );
                    }
                    ParseReportViewInfo(reportViewInfoNav, seriesId, out isReportViewOptional, out isReportViewShown);
                }
                else
                {
                    useDefaults = true;
                    if (hasNonDefaultUsages)
                    {
                        throw new InvalidDataException(
                            string.Format(
                                "Data source {0} reference in series '{1}' is missing the required ReportViewInfo element",
                                dataSourceId,
                                seriesId
                            )
                        );
                    }
                }
                
                // Each drawstyleroles/drawstylerole maps its style attribute to its role
                // attribute. A repeated style keeps the last role.
                Dictionary<string, string> roles = new Dictionary<string, string>();
                foreach (XPathNavigator drawStyleRoleNav in childNav.Select(ExpressionCache.DrawStyleRolePath))
                {
                    var styleNav = drawStyleRoleNav.SelectSingleNode(ExpressionCache.StyleAttributePath);
                    if (styleNav == null)
                    {
                        throw new InvalidDataException(
                            string.Format(
                                "Draw style role for data source '{0}' in series '{1}' is missing the required 'style' attribute",
                                dataSourceId,
                                seriesId
                            )
                        );
                    }
                    var roleNav = drawStyleRoleNav.SelectSingleNode(ExpressionCache.RoleAttributePath);
                    if (roleNav == null)
                    {
                        throw new InvalidDataException(
                            string.Format(
                                "Draw style role for data source '{0}' in series '{1}' is missing the required 'role' attribute",
                                dataSourceId,
                                seriesId
                            )
                        );
                    }
                    roles[styleNav.Value] = roleNav.Value;
                }

                DataSourceDescriptor dataSource;
                // The referenced id must already be in DataSources, after its roles have been
                // parsed.
                if (!DataSources.TryGetValue(dataSourceId, out dataSource))
                {
                    throw new InvalidDataException(
                        string.Format(
                            "Series '{0}' references undefined data source '{1}'",
                            seriesId,
                            dataSourceId
                        )
                    );
                }

                refs.Add(new DataSourceReference(dataSource, isPrimary, isReportViewShown, isReportViewOptional, roles, false));
            }

            return refs;
        }

        /// <summary>
        /// Both timesalesfield and realtimefield children are expected; the real-time navigator is
        /// dereferenced right after the assertion.
        /// </summary>
        private IntradayDataItemDefinition ParseIntradayDataItem(XPathNavigator currentNav)
        {
            var currentTimeSales = currentNav.SelectSingleNode(ExpressionCache.TimeSalesFieldPath);
            var currentRealtime = currentNav.SelectSingleNode(ExpressionCache.RealTimeFieldPath);

            Contract.Assert(currentTimeSales != null && currentRealtime != null);

            var binStrategyAttr = currentRealtime.SelectSingleNode(ExpressionCache.BinStrategyAttributePath);

            BinStrategy binStrategy;

            // A missing or unrecognised binstrategy attribute falls back to BinStrategy.First.
            // This TryParse overload is case-sensitive, so the attribute must match the member
            // name's casing exactly.
            if (binStrategyAttr == null || !Enum.TryParse(binStrategyAttr.Value, out binStrategy))
            {
                binStrategy = BinStrategy.First;
            }

            return new IntradayDataItemDefinition(
                new TimeSalesDataItemDefinition(currentTimeSales.Value),
                new RealTimeDataItemDefinition(currentRealtime.Value, binStrategy));
        }

        /// <summary>
        /// Enforces the rules for a series' references: there must be at least one, exactly one
        /// must be primary, and from format version 4 exactly one must carry the Line→Value draw
        /// style role. Two references with isprimary true, or none, both fail.
        /// </summary>
        private void AssertDataSourceReferencesInvariants(string seriesId, List<DataSourceReference> refs)
        {
            Contract.Requires(!String.IsNullOrEmpty(seriesId));
            Contract.Requires(refs != null);

            if (refs.Count == 0)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Series '{0}' has a 'datagroup' element but no data source references",
                        seriesId
                    )
                );
            }

            if (refs.Count(dsr => dsr.IsPrimary) != 1)
            {
                throw new InvalidDataException(
                    string.Format(
                        "Series '{0}' does not have a single primary data source reference",
                        seriesId
                    )
                );
            }

            // Contains is given the whole pair, so the style must be 'Line' and its role must be
            // 'Value', compared exactly.
            if (_formatVersion >= LineDrawStyleRoleRequiredVersion)
            {
                if (refs.Count(dsr => dsr.DrawStyleRoles.Contains(LineDrawStyleRole)) != 1)
                {
                    throw new InvalidDataException(
                        string.Format(
                            "Series '{0}' does not have a single data source reference participating in the 'Line' draw style",
                            seriesId
                        )
                    );
                }
            }
        }

        /// <summary>
        /// The default ids come first, followed by the element's own ids, unless excludedefaults is
        /// true. With defaults 1,2 and text '5' the result is 1,2,5, while excludedefaults='true'
        /// gives only 5.
        /// </summary>
        private IEnumerable<long> ParseSeriesDrawStylesElement(XPathNavigator currentNav)
        {
            // Relies on ParseSeriesDefaultsElement having already run for this document.
            Contract.Assert(this._defaultSeriesDrawStyleIds != null);

            List<long> drawStyleListIds = new List<long>();

            // Allow the master series to disable standard series draw styles
            var excludeStandardStyles = currentNav.SelectSingleNode(ExpressionCache.ExcludeDefaultDrawStylesAttrPath);
            if (excludeStandardStyles == null || !excludeStandardStyles.ValueAsBoolean)
            {
                drawStyleListIds.AddRange(_defaultSeriesDrawStyleIds);
            }

            string elementText = currentNav.Value;
            drawStyleListIds.AddRange(ParseDrawStyleIdElementText(elementText));

            return drawStyleListIds;
        }

        private static readonly char[] _drawStyleListDelimiters = { ',' };

        /// <summary>
        /// Parses comma-separated integer ids with empty tokens dropped, so '1,,3' gives 1 and 3.
        /// Any token that long.TryParse rejects, such as 'x', throws FormatException.
        /// </summary>
        private static IEnumerable<long> ParseDrawStyleIdElementText(string elementText)
        {
            string[] drawStyleIdTokens = elementText.Split(_drawStyleListDelimiters, StringSplitOptions.RemoveEmptyEntries);

            List<long> drawStyleListIds = new List<long>();

            foreach (string token in drawStyleIdTokens)
            {
                long id;

                if (!long.TryParse(token, out id))
                {
                    throw new FormatException("Invalid Format: draw styles list");
                }

                drawStyleListIds.Add(id);
            }

            return drawStyleListIds;
        }

        private IEnumerable<string> ParseStatsElement(XPathNavigator currentNav)
        {
            string elementText = currentNav.Value;
            return ParseStatsElementText(elementText);
        }

        private static readonly char[] _statsListDelimiters = { ',' };

        /// <summary>
        /// Parses comma-separated names with empty tokens dropped; the names are not trimmed.
        /// </summary>
        private static IEnumerable<string> ParseStatsElementText(string statsText)
        {
            return statsText.Split(_statsListDelimiters, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Collects only arg children, each turned into a key-value pair by GenerateAttributePair.
        /// Other children are ignored, and a repeated key makes Add throw.
        /// </summary>
        private IDictionary<string, string> ParseArgsElement(XPathNavigator currentNav)
        {
            IDictionary<string, string> args = new Dictionary<string, string>();

            foreach (XPathNavigator childNav in currentNav.SelectChildren(XPathNodeType.Element))
            {
                if (childNav.LocalName == "arg")
                {
                    args.Add(Utilities.FdsChartUtilities.GenerateAttributePair(childNav.Value));
                }
            }

            return args;
        }

        /// <summary>
        /// Groups list their members by seriesid, and each id must name a series already parsed, or
        /// the dictionary indexer throws KeyNotFoundException. The group title is resolved through
        /// setting keys only, without the technical-parameter substitution that series titles get.
        /// A repeated group id replaces the earlier group.
        /// </summary>
        private void ParseSeriesGroupsElement(XPathNavigator xpathNav)
        {
            XPathNodeIterator iterator = xpathNav.Select(ExpressionCache.SeriesGroupPath);

            foreach (XPathNavigator iteratorNav in iterator)
            {
                string id = iteratorNav.SelectSingleNode(ExpressionCache.IdPath).Value;

                StringFormat menuTitleFormat = ParseFormattedStringElement(iteratorNav.SelectSingleNode(ExpressionCache.MenuTitlePath));

                XPathNodeIterator seriesIdIterator = iteratorNav.Select(ExpressionCache.SeriesIdPath);

                IList<SeriesBehavior> includedSeries = new List<SeriesBehavior>();

                foreach (XPathNavigator seriesIdNav in seriesIdIterator)
                {
                    string seriesId = seriesIdNav.Value;

                    includedSeries.Add(SeriesBehaviorsById[seriesId]);
                }

                string menuTitle = ResolveString(menuTitleFormat);

                SeriesBehaviorGroup group = new SeriesBehaviorGroup(id, menuTitle, includedSeries);

                SeriesBehaviorGroupsById[id] = group;
            }
        }

        /// <summary>
        /// A formatted string is a string child holding the format, plus setting children whose
        /// text are its arguments. The arguments are ordered by the integer id attribute, not by
        /// document position: id 2 'b' followed by id 1 'a' yields 'a','b'. A repeated id makes
        /// SortedDictionary.Add throw, and a missing string child or id attribute causes a null
        /// dereference.
        /// </summary>
        private StringFormat ParseFormattedStringElement(XPathNavigator currentNav)
        {
            string format = currentNav.SelectSingleNode(ExpressionCache.StringPath).Value;

            SortedDictionary<int, string> settings = new SortedDictionary<int, string>();

            foreach (XPathNavigator settingNav in currentNav.Select(ExpressionCache.SettingPath))
            {
                settings.Add(settingNav.SelectSingleNode(ExpressionCache.IdAttributePath).ValueAsInt, settingNav.Value);
            }

            return new StringFormat(format, settings.Values);
        }

        /// <summary>
        /// Every child of an args element must be an arg with a key attribute, and the body of each
        /// arg is itself a formatted string. A repeated key makes Add throw.
        /// </summary>
        private IDictionary<string, StringFormat> ParseFormatedArgs(XPathNavigator currentNav)
        {
            IDictionary<string, StringFormat> args = new Dictionary<string, StringFormat>();

            foreach (XPathNavigator childNav in currentNav.SelectChildren(XPathNodeType.Element))
            {
                if (childNav.LocalName != "arg")
                {
                    throw new InvalidDataException(String.Format("Invalid name {0} in args", childNav.LocalName));
                }

                var keyNav = childNav.SelectSingleNode(ExpressionCache.KeyAttributePath);

                if (keyNav == null)
                {
                    throw new InvalidDataException("Arg does not have a key attribute");
                }

                string key = keyNav.Value;

                StringFormat arg = ParseFormattedStringElement(childNav);

                args.Add(key, arg);
            }

            return args;
        }

        /// <summary>
        /// Returns true when the document version is at least the feature's number. For example,
        /// version 5 supports every feature numbered 5 or lower.
        /// </summary>
        private bool Supports(FeatureVersion feature)
        {
            int intValue = (int)feature;

            return (_formatVersion >= intValue);
        }

        /// <summary>
        /// The draw style role that AssertDataSourceReferencesInvariants requires on exactly one
        /// reference from version 4, and that the bare-fql form gives its only reference.
        /// </summary>
        private static readonly KeyValuePair<string, string> LineDrawStyleRole =
            new KeyValuePair<string, string>("Line", "Value");

        /// <summary>
        /// StringFormat receives a lookup into SettingKeysById, and any key it looks up that has no
        /// entry throws KeyNotFoundException.
        /// </summary>
        private string ResolveString(StringFormat format)
        {
            string resolved = format.ToString((string key) => this.SettingKeysById[key]);

            return resolved;
        }

        /// <summary>
        /// Returns the selected node's value. If nothing is selected, it throws
        /// InvalidDataException naming the element's text and the XPath expression that matched
        /// nothing.
        /// </summary>
        private static string GetAttributeOrThrow(XPathNavigator xpathNav, XPathExpression expression)
        {
            var navigator = xpathNav.SelectSingleNode(expression);
            if (navigator == null)
            {
                throw new InvalidDataException(String.Format("Error or Missing {0} - {1}", xpathNav.Value, expression.Expression));
            }
            return navigator.Value;
        }
    }
}
