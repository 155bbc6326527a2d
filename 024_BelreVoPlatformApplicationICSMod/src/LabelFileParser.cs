/*
 * Turns the XML of a label file into FdsChartPropertyDefinition objects. Subclasses read the
 * file's format version with ParseVersionElement, which falls back to 1 when the file has none.
 * They then build one LabelElementParser for each label element. That parser reads the required
 * Name, Formula, IdType and LabelType children and any optional children. It builds a data source
 * from three parts: a base source (plain text or FQL), an optional stitching calculation that
 * joins a real-time field onto that base, and a variable mapping. Four label names get fixed
 * definitions instead. Every parse shares the precompiled XPath expressions in
 * CompiledXParthExpressions, and the two string maps convert between file strings and the enums.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.XPath;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Abstract class / base class intended to share 
    /// common functionality and parsing props between implementations 
    /// of LabelFileParser.  Including: version number.
    /// </summary>
    public abstract class LabelFileParser
    {
        /// <summary>
        /// Format version read by ParseVersionElement. It stays at the int default of 0 until that
        /// method has run, so subclasses must call ParseVersionElement before they read it.
        /// </summary>
        protected int _formatVersion
        {
            get;
            set;
        }
        #region version element helpers
        protected void ParseVersionElement(XPathNavigator xpathNav)
        {
            // The path Labels/Version is relative, so xpathNav must sit above the Labels element,
            // for example at the document root. ValueAsInt throws if the element's text is not an
            // integer. It does not fall back to the default.
            XPathNavigator versionElement = xpathNav.SelectSingleNode(CompiledXParthExpressions.FormatVersionPath);
            if (versionElement != null)
            {
                this._formatVersion = versionElement.ValueAsInt;
                return;
            }
            else
            {
                // A file with no Version element is treated as format version 1.
                this._formatVersion = 1;
            }
        }
        #endregion

        #region label element helpers
        
        /// <summary>
        /// Parses one label element. The constructor does all the work, so Label is set exactly
        /// once, when the object is built. Callers then read Label.
        /// </summary>
        protected class LabelElementParser
        {
            private int _formatVersion;

            public FdsChartPropertyDefinition Label { get; private set; }

            public LabelElementParser( int version, XPathNavigator propNav)
            {
                this._formatVersion = version;
                this.ParseLabelElement(propNav);
            }

            private void ParseLabelElement(XPathNavigator propNav)
            {
                // Name, Formula and IdType are required children. SelectSingleNode returns null
                // for a missing child, so dereferencing Value throws NullReferenceException when
                // any of them is absent.
                string name = propNav.SelectSingleNode(CompiledXParthExpressions.NamePath).Value;
                string formula = propNav.SelectSingleNode(CompiledXParthExpressions.FormulaPath).Value;
                string idTypeStr = propNav.SelectSingleNode(CompiledXParthExpressions.IdTypePath).Value;
                // LabelIdTypeStringMap maps any unrecognised string to CustomId. Only in that case
                // is the raw text kept as the custom id string. For example, "Primary ID" gives
                // PrimaryId with an empty idTypeStr, while "MyId" gives CustomId with idTypeStr
                // "MyId".
                FdsChartPropertyIdType idType = GetLabelIdType(idTypeStr);
                if (idType != FdsChartPropertyIdType.CustomId)
                {
                    idTypeStr = string.Empty;
                }
                // LabelType is required too. Unlike IdType, an unrecognised value throws
                // ArgumentException, because LabelResultTypeStringMap has no fallback. Matching is
                // exact and case-sensitive.
                FdsChartPropertyResultType resultType = GetLabelResultType(propNav.SelectSingleNode(CompiledXParthExpressions.LabelTypePath).Value);

                string realTimeField = null;
                // With no CacheTime element, FQL sources are built with TimeSpan.MaxValue as the
                // cache time.
                TimeSpan cacheTime = TimeSpan.MaxValue;
                string realTimeFieldBaseFormula = null;
                string rtTimezone = string.Empty;
                bool isRtTimeField = false;
                // Optional
                string statName = string.Empty;
                string statFormula = string.Empty;
                string displayName = string.Empty;
                bool hideFromLibrary = false;
                bool needsNext = false;

                // Looks only at direct element children. Names not listed below are ignored, and
                // if a child repeats, the last one wins.
                foreach (XPathNavigator childNav in propNav.SelectChildren(XPathNodeType.Element))
                {
                    switch (childNav.LocalName)
                    {
                        case "RealTimeFieldName":
                            realTimeField = childNav.Value;
                            break;
                        case "CacheTime":
                            // CacheTime is a whole number of seconds. For example, 300 becomes a
                            // TimeSpan of 00:05:00.
                            cacheTime = new TimeSpan(0, 0, childNav.ValueAsInt);
                            break;
                        case "BasePriceFormula":
                            realTimeFieldBaseFormula = childNav.Value;
                            break;
                        case "SourceTimeZone":
                            // The mere presence of SourceTimeZone marks the source as a time
                            // field, even when its text is empty.
                            isRtTimeField = true;
                            rtTimezone = childNav.Value;
                            break;
                        case "StatName":
                            statName = childNav.Value;
                            break;
                        case "StatFormula":
                            statFormula = childNav.Value;
                            break;
                        case "NeedNextSeries":
                            // ValueAsBoolean uses XML boolean rules, so "true" or "1" set the flag
                            // and any other non-boolean text throws.
                            needsNext = childNav.ValueAsBoolean;
                            break;
                        case "DisplayName":
                            displayName = childNav.Value;
                            break;
                        case "HideFromPropertyLibrary":
                            hideFromLibrary = childNav.ValueAsBoolean;
                            break;
                    }
                }

                // This runs after idTypeStr was settled above, so idTypeStr is not recomputed. A
                // CustomId label with NeedNextSeries keeps its custom string while its id type
                // becomes SeriesId.
                if (needsNext)
                {
                    idType = FdsChartPropertyIdType.SeriesId;
                }

                // Generate hardcoded definitions if they are defined in the file
                if (name.Equals("IC_PRICE_LAST", StringComparison.InvariantCultureIgnoreCase))
                {
                    this.Label = Generate_IC_PRICE_LAST_def(name, formula, displayName, cacheTime, realTimeField);
                }
                else if (name.Equals("IC_PRICE_HIGH", StringComparison.InvariantCultureIgnoreCase))
                {
                    this.Label = Generate_IC_PRICE_HIGH_def(name, formula, displayName, cacheTime, realTimeField);
                }
                else if (name.Equals("IC_PERIOD_PRICE_CHANGE", StringComparison.InvariantCultureIgnoreCase))
                {
                    this.Label = Generate_IC_PERIOD_PRICE_CHANGE_def(name, formula, realTimeFieldBaseFormula, displayName, cacheTime, realTimeField);
                }
                else if (name.Equals("IC_TR", StringComparison.InvariantCultureIgnoreCase))
                {
                    this.Label = Generate_IC_TR_def(name, formula, displayName, cacheTime);
                }
                // Generate run-of-the-mill definition
                else
                {                    
                    // The generic path uses every parsed value. It builds the base source from the
                    // id type, the stitching calculation from the real-time field, and the
                    // variable mapping from the result type and field.
                    IInitialSourceDefinition baseSourceDef = GenerateBaseSourceDefinition(idType, formula, needsNext, cacheTime, isRtTimeField, rtTimezone);
                    CalculationSourceDefinition stitchingDef = GenerateStitchingDefinition(realTimeField, realTimeFieldBaseFormula, resultType, formula);
                    FdsChartPropertyPerModeDataSourceDefinition modeDef = new FdsChartPropertyPerModeDataSourceDefinition(baseSourceDef, stitchingDef, GenerateVariableMapping(resultType, realTimeField));

                    // The same per-mode object fills both mode slots, so generic labels behave the
                    // same in both modes.
                    FdsChartDataSourceDefinition sourceDef = new FdsChartDataSourceDefinition(
                        idType,
                        idTypeStr,
                        modeDef,
                        modeDef
                        );

                    // The stored result type is the collapsed one from GenerateVersion2ResultType.
                    // The original LabelType only shapes the stitching calculation and the
                    // variable mapping.
                    this.Label = new FdsChartPropertyDefinition(
                        name,
                        GenerateVersion2ResultType(resultType),
                        sourceDef,
                        displayName,
                        statName,
                        statFormula,
                        hideFromLibrary);
                }
                
            }

            /// <summary>
            /// Fixed definition with a NoOp calculation and no stitching base. The real-time field
            /// is binned accumulatively. The two modes get separate CalculationSourceDefinition
            /// objects that share one IntradayDefinition and one CalculationDefinition. The
            /// variable mapping is built for Price, so it is Now/Now when a field is given and null
            /// otherwise.
            /// </summary>
            private FdsChartPropertyDefinition Generate_IC_PRICE_LAST_def(string name, string formula, string displayName, TimeSpan cacheTime, string field)
            {                 
                IInitialSourceDefinition baseSourceDef = GenerateBaseSourceDefinition(FdsChartPropertyIdType.PrimaryId, formula, false, cacheTime, false, string.Empty);
                Dictionary<string, string> variableMapping = GenerateVariableMapping(FdsChartPropertyResultType.Price, field);
                CalculationDefinition calDef = new CalculationDefinition("NoOp");
                IntradayDefinition intraDef = new IntradayDefinition(new RealTimeDefinition(field, BinStrategy.Accumulative), null);
                FdsChartPropertyPerModeDataSourceDefinition perMode1 = new FdsChartPropertyPerModeDataSourceDefinition(baseSourceDef, new CalculationSourceDefinition(null, intraDef, calDef), variableMapping);
                FdsChartPropertyPerModeDataSourceDefinition perMode2 = new FdsChartPropertyPerModeDataSourceDefinition(baseSourceDef, new CalculationSourceDefinition(null, intraDef, calDef), variableMapping);
                FdsChartDataSourceDefinition sourceDef = new FdsChartDataSourceDefinition(FdsChartPropertyIdType.PrimaryId, string.Empty, perMode1, perMode2);

                FdsChartPropertyDefinition propDef = new FdsChartPropertyDefinition(
                        name,
                        FdsChartPropertyResultType.Price,
                        sourceDef,
                        displayName,
                        string.Empty,
                        string.Empty,
                        false);
                return propDef;
            }

            private FdsChartPropertyDefinition Generate_IC_PRICE_HIGH_def(string name, string formula, string displayName, TimeSpan cacheTime, string field)
            {
                // With PrimaryId, GenerateBaseSourceDefinition always returns an FqlDefinition, so
                // this cast never yields null.
                FqlDefinition baseSourceDef = this.GenerateBaseSourceDefinition(FdsChartPropertyIdType.PrimaryId, formula, false, cacheTime, false, string.Empty) as FqlDefinition;
                // Both modes share this Max calculation.
                CalculationDefinition calDef = new CalculationDefinition("Max");
                // PeriodHigh selects the zoom start/end date and time variables, whether or not a
                // field is given.
                Dictionary<string, string> variableMapping = GenerateVariableMapping(FdsChartPropertyResultType.PeriodHigh, field);
                // Mode 1 stitches the label's own FQL formula with the accumulative real-time
                // field.
                FdsChartPropertyPerModeDataSourceDefinition perMode1 = new FdsChartPropertyPerModeDataSourceDefinition(
                    baseSourceDef, new CalculationSourceDefinition(baseSourceDef, new IntradayDefinition(new RealTimeDefinition(field, BinStrategy.Accumulative), null), calDef), variableMapping);
                // Mode 2 has no FQL stitching base. It takes LAST_1 with the Last bin strategy
                // plus a TimeSalesDefinition on the label's field.
                FdsChartPropertyPerModeDataSourceDefinition perMode2 = new FdsChartPropertyPerModeDataSourceDefinition(
                    baseSourceDef, new CalculationSourceDefinition(
                        null, 
                        new IntradayDefinition(
                            new RealTimeDefinition("LAST_1", BinStrategy.Last), 
                            new TimeSalesDefinition(field)),
                        calDef), 
                    variableMapping);
                FdsChartDataSourceDefinition sourceDef = new FdsChartDataSourceDefinition(FdsChartPropertyIdType.PrimaryId, string.Empty, perMode1, perMode2);

                FdsChartPropertyDefinition propDef = new FdsChartPropertyDefinition(
                        name,
                        FdsChartPropertyResultType.Price,
                        sourceDef,
                        displayName,
                        string.Empty,
                        string.Empty,
                        false);
                return propDef;
            }

            /// <summary>
            /// Fixed definition for period percentage change. The result type is Decimal, and a
            /// PercentageChange calculation is shared by both modes.
            /// </summary>
            private FdsChartPropertyDefinition Generate_IC_PERIOD_PRICE_CHANGE_def(string name, string formula, string baseFormula, string displayName, TimeSpan cacheTime, string field)
            {
                IInitialSourceDefinition baseSourceDef = this.GenerateBaseSourceDefinition(FdsChartPropertyIdType.PrimaryId, formula, false, cacheTime, false, string.Empty);
                // baseFormula comes from the BasePriceFormula child and uses the label's cache
                // time. It is built even when that child was absent.
                FqlDefinition fqlBaseDef = new FqlDefinition(baseFormula, cacheTime, false, string.Empty);
                RealTimeDefinition rtDef = new RealTimeDefinition(field, BinStrategy.Accumulative);
                // PeriodPercentageChange gives the zoom date and time variable mapping.
                Dictionary<string, string> variableMapping = GenerateVariableMapping(FdsChartPropertyResultType.PeriodPercentageChange, field);
                CalculationDefinition calDef = new CalculationDefinition("PercentageChange");
                // Mode 1 stitches the BasePriceFormula FQL with the accumulative real-time field.
                FdsChartPropertyPerModeDataSourceDefinition perMode1 = new FdsChartPropertyPerModeDataSourceDefinition(
                    baseSourceDef,
                    new CalculationSourceDefinition(fqlBaseDef, new IntradayDefinition(rtDef, null), calDef), 
                    variableMapping);
                // Mode 2 drops the FQL base and pairs the same real-time definition with a
                // TimeSalesDefinition on the field.
                FdsChartPropertyPerModeDataSourceDefinition perMode2 = new FdsChartPropertyPerModeDataSourceDefinition(
                    baseSourceDef,
                    new CalculationSourceDefinition(
                        null,
                        new IntradayDefinition(
                            rtDef,                            
                            new TimeSalesDefinition(field)),
                        calDef),
                    variableMapping);
                FdsChartDataSourceDefinition sourceDef = new FdsChartDataSourceDefinition(FdsChartPropertyIdType.PrimaryId, string.Empty, perMode1, perMode2);

                FdsChartPropertyDefinition propDef = new FdsChartPropertyDefinition(
                        name,
                        FdsChartPropertyResultType.Decimal,
                        sourceDef,
                        displayName,
                        string.Empty,
                        string.Empty,
                        false);
                return propDef;
            }

            /// <summary>
            /// Fixed definition for IC_TR. It takes no real-time field from the file: LAST_1 is
            /// always used, and the calculation is TotalReturn. The result type is Decimal.
            /// </summary>
            private FdsChartPropertyDefinition Generate_IC_TR_def(string name, string formula, string displayName, TimeSpan cacheTime)
            {
                IInitialSourceDefinition baseSourceDef = this.GenerateBaseSourceDefinition(
                    FdsChartPropertyIdType.PrimaryId, 
                    formula, 
                    false,
                    cacheTime,
                    false,
                    string.Empty);
                RealTimeDefinition rtDef = new RealTimeDefinition("LAST_1", BinStrategy.Accumulative);
                // Fixed FQL stitching base shared by both modes. It uses the label's cache time,
                // is not a time field and has an empty time zone.
                FqlDefinition cumRetDef = new FqlDefinition(
                    "FLOAT_ARRAY RT=FG_RETURN_ICS(VARZOOM_ED-1AY,VARZOOM_ED,D,VARCCY,VARSPL,VARSPN,VARRET,,,,VARWGT);" +
                        "FLOAT_ARRAY P=FG_PRICE_ICS(VARZOOM_ED,VARZOOM_ED,D,varCCY,varSPL,varSPN,,,varWGT);" +
                        "RT[-1]/P[-1]/NOT_NA(RT[0]);",
                    cacheTime,
                    false,
                    string.Empty);
                // Built for PeriodPercentageChange, so the zoom date and time variables are
                // mapped.
                Dictionary<string, string> variableMapping = GenerateVariableMapping(FdsChartPropertyResultType.PeriodPercentageChange, "LAST_1");
                CalculationDefinition calDef = new CalculationDefinition("TotalReturn");
                FdsChartPropertyPerModeDataSourceDefinition perMode1 = new FdsChartPropertyPerModeDataSourceDefinition(
                    baseSourceDef,
                    new CalculationSourceDefinition(cumRetDef, new IntradayDefinition(rtDef, null), calDef),
                    variableMapping);
                // In mode 2 the base source is an empty PlainTextDefinition, so the label's
                // Formula takes part only in mode 1.
                FdsChartPropertyPerModeDataSourceDefinition perMode2 = new FdsChartPropertyPerModeDataSourceDefinition(
                    new PlainTextDefinition(string.Empty),
                    new CalculationSourceDefinition(
                        cumRetDef,
                        new IntradayDefinition(
                            rtDef,
                            new TimeSalesDefinition("LAST_1")),
                        calDef),
                    variableMapping);
                FdsChartDataSourceDefinition sourceDef = new FdsChartDataSourceDefinition(FdsChartPropertyIdType.PrimaryId, string.Empty, perMode1, perMode2);

                FdsChartPropertyDefinition propDef = new FdsChartPropertyDefinition(
                        name,
                        FdsChartPropertyResultType.Decimal,
                        sourceDef,
                        displayName,
                        string.Empty,
                        string.Empty,
                        false);
                return propDef;
            }

            /// <summary>
            /// NotAFormula makes the formula text a literal PlainTextDefinition. Every other id
            /// type produces an FqlDefinition that carries the cache time, the time-field flag and
            /// the time zone.
            /// </summary>
            private IInitialSourceDefinition GenerateBaseSourceDefinition(FdsChartPropertyIdType it, string formula, bool needsNext, TimeSpan cacheTime, bool isTime, string timezone)
            {
                if( it == FdsChartPropertyIdType.NotAFormula )
                {
                    return new PlainTextDefinition(formula);
                }
                return new FqlDefinition(formula, cacheTime, isTime, timezone);
            }

            private CalculationSourceDefinition GenerateStitchingDefinition(string fieldName, string baseFormula, FdsChartPropertyResultType labelType, string formula)
            {
                // A label without a RealTimeFieldName gets no stitching at all. The per-mode
                // definition then receives null.
                if (string.IsNullOrEmpty(fieldName)) return null;

                // For PeriodHigh and PeriodLow the label's own formula replaces BasePriceFormula
                // as the stitching base. For example, a PeriodLow label with field X stitches its
                // formula with X under the Min calculation.
                if (labelType == FdsChartPropertyResultType.PeriodHigh || labelType == FdsChartPropertyResultType.PeriodLow)
                {
                    baseFormula = formula;
                }

                // When no base formula remains, the base is null. Otherwise the base FQL always
                // uses TimeSpan.MaxValue as its cache time, whatever CacheTime said.
                return new CalculationSourceDefinition(
                    string.IsNullOrEmpty(baseFormula) ? null : new FqlDefinition(baseFormula, TimeSpan.MaxValue, false, ""),
                    new IntradayDefinition(new RealTimeDefinition(fieldName, BinStrategy.Accumulative), null),
                    GenerateTransformationDef(labelType));
            }

            /// <summary>
            /// Chooses the calculation applied when a real-time field is stitched, based on the
            /// label's original LabelType.
            /// </summary>
            private CalculationDefinition GenerateTransformationDef(FdsChartPropertyResultType labelType)
            {
                string calculationName;
                switch (labelType)
                {
                    case FdsChartPropertyResultType.PeriodHigh:
                        calculationName = "Max";
                        break;
                    case FdsChartPropertyResultType.PeriodLow:
                        calculationName = "Min";
                        break;
                    case FdsChartPropertyResultType.PercentagePriceChange:
                    case FdsChartPropertyResultType.PeriodPercentageChange:
                        calculationName = "PercentageChange";
                        break;
                    case FdsChartPropertyResultType.PriceChange:
                        calculationName = "Subtraction";
                        break;
                    // Decimal, Price, Date, Time, String, Integer and ALVATECChart all end up here
                    // and get NoOp.
                    default:
                        calculationName = "NoOp";
                        break;
                }

                return new CalculationDefinition(calculationName);
            }

            /// <summary>
            /// The order of the checks matters. Period types get the zoom variables even without a
            /// field. Other types get Now/Now only when a field exists. For example, Decimal with a
            /// field gives Now/Now, and Decimal without one gives null.
            /// </summary>
            private Dictionary<string, string> GenerateVariableMapping(FdsChartPropertyResultType resultType, string fieldName)
            {
                if (resultType == FdsChartPropertyResultType.PeriodPercentageChange
                    || resultType == FdsChartPropertyResultType.PeriodHigh
                    || resultType == FdsChartPropertyResultType.PeriodLow )
                {
                    return new Dictionary<string, string>
                    {
                        {"Start Date", "varZOOM_SD"},
                        {"End Date", "varZOOM_ED"},
                        {"Start Time", "varZOOM_ST"},
                        {"End Time", "varZOOM_ET"}
                    };
                }

                // Map Start and End date for FQL functions like FG_BW which use the content area date
                if (!string.IsNullOrEmpty(fieldName))
                {
                    return new Dictionary<string, string>
                    {
                        {"Start Date", "Now"},
                        {"End Date", "Now"}
                    };
                }

                return null;
            }
           
            /// <summary>
            /// Collapses the file's LabelType to the stored result type. Change types become Price,
            /// percentage types become Decimal, and ALVATECChart becomes String. A value not listed
            /// throws NotImplementedException, which escapes from the constructor.
            /// </summary>
            private FdsChartPropertyResultType GenerateVersion2ResultType(FdsChartPropertyResultType resultType)
            {
                switch (resultType)
                {
                    case FdsChartPropertyResultType.String:
                    case FdsChartPropertyResultType.Decimal:
                    case FdsChartPropertyResultType.Price:
                    case FdsChartPropertyResultType.Date:
                    case FdsChartPropertyResultType.Time:
                    case FdsChartPropertyResultType.Integer:
                        return resultType;
                    case FdsChartPropertyResultType.PriceChange:
                    case FdsChartPropertyResultType.PeriodHigh:
                    case FdsChartPropertyResultType.PeriodLow:
                        return FdsChartPropertyResultType.Price;
                    case FdsChartPropertyResultType.PercentagePriceChange:
                    case FdsChartPropertyResultType.PeriodPercentageChange:
                        return FdsChartPropertyResultType.Decimal;
                    case FdsChartPropertyResultType.ALVATECChart:
                        return FdsChartPropertyResultType.String;
                    default:
                        throw new NotImplementedException("Unknown ResulType");
                }                   
            }
        }
        

        #endregion

        #region xpath expression helper
        /// <summary>
        /// Compiled once, when the class is first used. The first four paths are relative to the
        /// document root. The last four are relative to a single label element.
        /// </summary>
        protected static class CompiledXParthExpressions
        {
            public static XPathExpression FormatVersionPath { get; private set; }

            public static XPathExpression BelreVoLabelPath { get; private set; }

            public static XPathExpression SeriesLabelPath { get; private set; }

            public static XPathExpression UserLabelPath { get; private set; }

            public static XPathExpression NamePath { get; private set; }

            public static XPathExpression FormulaPath { get; private set; }

            public static XPathExpression IdTypePath { get; private set; }

            public static XPathExpression LabelTypePath { get; private set; }

            /// <summary>
            /// Static Constructor
            /// </summary>
            /// <remarks>Used to cache all Xpaths expressions for lookup later</remarks>
            static CompiledXParthExpressions()
            {
                // The empty document exists only to supply a navigator whose Compile method builds
                // the expressions.
                XmlDocument construct = new XmlDocument();
                XPathNavigator nav = construct.CreateNavigator();

                FormatVersionPath = nav.Compile("Labels/Version");
                BelreVoLabelPath = nav.Compile("Labels/BelreVoLabels/BelreVoLabel");
                SeriesLabelPath = nav.Compile("Labels/SeriesLabels/SeriesLabel");
                UserLabelPath = nav.Compile("Labels/UserLabels/UserLabel");
                NamePath = nav.Compile("Name");
                FormulaPath = nav.Compile("Formula");
                IdTypePath = nav.Compile("IdType");
                LabelTypePath = nav.Compile("LabelType");
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Public entry points that let callers convert between file strings and the two enums
        /// without reaching the private maps.
        /// </summary>
        public static FdsChartPropertyResultType GetLabelResultType(string type)
        {
            return LabelResultTypeStringMap.GetLabelType(type);
        }

        public static string GetLabelResultTypeString(FdsChartPropertyResultType type)
        {
            return LabelResultTypeStringMap.GetTypeString(type);
        }

        public static FdsChartPropertyIdType GetLabelIdType(string type)
        {
            return LabelIdTypeStringMap.GetLabelType(type);
        }

        public static string GetLabelIdTypeString(FdsChartPropertyIdType type)
        {
            return LabelIdTypeStringMap.GetTypeString(type);
        }
        #endregion

        // Helpers
        private static class LabelResultTypeStringMap
        {
            /// <summary>
            /// Keys are matched exactly and case-sensitively. The file string "FDSChart" maps to
            /// ALVATECChart.
            /// </summary>
            private static Dictionary<string, FdsChartPropertyResultType> _dic = new Dictionary<string, FdsChartPropertyResultType>
            {
                {"Decimal", FdsChartPropertyResultType.Decimal},
                {"Price", FdsChartPropertyResultType.Price},
                {"Date", FdsChartPropertyResultType.Date},
                {"Time", FdsChartPropertyResultType.Time},
                {"String", FdsChartPropertyResultType.String},
                {"Integer", FdsChartPropertyResultType.Integer},
                {"FDSChart", FdsChartPropertyResultType.ALVATECChart},
                {"PriceChange", FdsChartPropertyResultType.PriceChange},
                {"PercentagePriceChange", FdsChartPropertyResultType.PercentagePriceChange},
                {"PeriodPercentageChange", FdsChartPropertyResultType.PeriodPercentageChange},
                {"PeriodLow", FdsChartPropertyResultType.PeriodLow},
                {"PeriodHigh", FdsChartPropertyResultType.PeriodHigh}
            };

            public static FdsChartPropertyResultType GetLabelType(string type)
            {
                FdsChartPropertyResultType resultType;
                // Unknown strings throw ArgumentException. A null string makes TryGetValue throw
                // ArgumentNullException.
                if (!_dic.TryGetValue(type, out resultType))
                {
                    throw new ArgumentException(String.Format("Type {0} does not exist.", type));
                }
                return resultType;
            }

            public static string GetTypeString(FdsChartPropertyResultType type)
            {
                // The reverse lookup goes through the GetDescription extension and does not
                // consult _dic.
                return type.GetDescription();
            }
        }

        private static class LabelIdTypeStringMap
        {
            /// <summary>
            /// Keys include spaces and are matched exactly and case-sensitively. For example,
            /// "Primary ID" is recognised but "PrimaryId" falls through to CustomId.
            /// </summary>
            private static Dictionary<string, FdsChartPropertyIdType> _dic = new Dictionary<string, FdsChartPropertyIdType>
            {
                {"Primary ID", FdsChartPropertyIdType.PrimaryId},
                {"Relative ID", FdsChartPropertyIdType.RelativeId},
                {"None", FdsChartPropertyIdType.None},
                {"Not a Formula", FdsChartPropertyIdType.NotAFormula},
                {"Series ID", FdsChartPropertyIdType.SeriesId},
                {"Custom ID", FdsChartPropertyIdType.CustomId}
            };

            /// <summary>
            /// Never throws on an unknown string. Anything unmatched becomes CustomId, and
            /// ParseLabelElement relies on this to keep the raw text as the custom id.
            /// </summary>
            public static FdsChartPropertyIdType GetLabelType(string type)
            {
                FdsChartPropertyIdType idType;
                if (!_dic.TryGetValue(type, out idType))
                {
                    idType = FdsChartPropertyIdType.CustomId;
                }
                return idType;
            }

            /// <summary>
            /// Like the result-type map, the reverse direction depends on GetDescription, not on
            /// the dictionary keys above.
            /// </summary>
            public static string GetTypeString(FdsChartPropertyIdType type)
            {
                return type.GetDescription();
            }
        }
    }

    
}
