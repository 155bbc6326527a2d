/*
 * Holds the constants that the rest of the application shares: attribute and field names, formula
 * variable tokens, settings keys, directory names, file extensions and display labels, plus a few
 * lookup tables and helpers. Period data comes in two forms: PeriodInfo fills three static
 * dictionaries in its static constructor, while PeriodDataDictionary builds a PeriodData table on
 * first read and PeriodStartDateToData indexes that same table by start date. VersionInfo is an
 * immutable three-part version with equality and ordering operators, and Versions holds the
 * current version and several fixed threshold versions. Two styleset texts are read from
 * configuration files on first get and kept in static fields. GetDatabaseCode maps database
 * numbers to quoted codes, SplitAttribute splits an attribute string through the chart utilities
 * and rejects an empty key, and two regular expressions test property-name prefixes.
 */
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    ///
    /// Our set of globals
    ///
    /// </summary>
    public class Globals
    {
        /// <summary>
        /// Attribute pair with key "Format" and a custom date pattern as its value. KeyValuePair is
        /// a struct, so every reader of this static readonly field gets its own copy and cannot
        /// change the shared default.
        /// </summary>
        public static readonly KeyValuePair<string, string>
            FdsChartDefaultDateFormartAttribute
                = new KeyValuePair<string, string>("Format", "dd-MMM-yyyy");

        /// <summary>
        /// Built during type initialization by passing g_sFormat2F to
        /// FdsChartUtilities.GenerateAttributePair. That constant is declared further down, but a
        /// const is fixed at compile time, so declaration order does not matter here. Changing
        /// g_sFormat2F changes this default pair as well.
        /// </summary>
        public static readonly KeyValuePair<string, string>
            FdsChartDefaultValueDataFormatAttribute
                = FdsChartUtilities.GenerateAttributePair(g_sFormat2F);

        #region AXIS Sub_Attributes
        /// <summary>
        /// Axis sub-attribute names. g_sValueLabel is mixed case while the other three are upper
        /// case, so the exact text matters wherever these names are matched against stored
        /// attributes.
        /// </summary>
        public const string g_sAxisName = "AXISNAME";

        public const string g_sLabels = "LABELS";

        public const string g_sValueLabel = "Value";

        public const string g_sName = "NAME";
        #endregion

        #region IC Attribute Names

        /// <summary>
        /// IC_NAME_REL begins with the full text of IC_NAME, so a prefix test against g_sIC_NAME
        /// would also match the relative form. Exact comparison keeps the two apart.
        /// </summary>
        public const string g_sIC_NAME = "IC_NAME";
        public const string g_sIC_REL_NAME = "IC_NAME_REL";
        public const string g_sIC_STARTDATE = "IC_DATE_START";
        public const string g_sIC_ENDDATE = "IC_DATE_END";

        /// <summary>
        /// Color variable names. They use the same "var" prefix as the formula variable tokens
        /// further down, so they are read as template variables and not as plain attribute names.
        /// </summary>
        public const string g_sUpColor = "varUpColor";
        public const string g_sDownColor = "varDownColor";
        public const string g_sNeutralColor = "varNeutralColor";
        public const string g_sActColor = "varActColor";
        public const string g_sEstColor = "varEstColor";

        // Strings for the special series attributes: AlternatingDaysColor and OffHourColor
        public const string AlternatingDaysColorRole = "AlternatingDaysColor";
        /// <summary>
        /// Each special color role has its own transformation id string. Role and id are separate
        /// constants, so renaming one does not rename its partner, and both have to be kept in step
        /// with any saved data that refers to them.
        /// </summary>
        public const string AlternatingDaysTransformationId = "AlternatingDaysTransformation";
        public const string OffHourColorRole = "OffHourColor";
        public const string OffHourColorTransformationId = "OffHourColorTransformation";
        /// <summary>
        /// Fallback role text, distinct from both special role names, so it can never be mistaken
        /// for either of them.
        /// </summary>
        public const string UndefinedColorRole = "UNDEFINED_COLOR_ROLE";

        /// <summary>
        /// Each format constant is one "key=value" string, not a pair. The three differ only in the
        /// digit before F, and g_sFormat2F also seeds FdsChartDefaultValueDataFormatAttribute
        /// above.
        /// </summary>
        public const string g_sFormat2F = "Format=#.2F";
        public const string g_sFormat4F = "Format=#.4F";
        public const string g_sFormat6F = "Format=#.6F";

        /// <summary>
        /// Composite format string with placeholders {0} through {3}. {3} appears twice, once as
        /// the object of the outer property element and once inside the nested crosshair-index
        /// element, so a string.Format call needs at least four arguments. The text ends with a
        /// newline, so consecutive tooltip lines built from it stack vertically.
        /// </summary>
        public const string
            g_sTooltipFormat = "{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n";

        /// <summary>
        /// g_sDateLabel has the same text as g_sDateDataName, and g_sPriceLabel shares "Price" with
        /// g_sPriceDataName and g_sPriceSeriesTypeName. Equal text does not mean these constants
        /// fill the same role, so change each one on its own terms.
        /// </summary>
        public const string g_sDateLabel = "Date";
        public const string g_sPriceLabel = "Price";
        public const string g_sVolumeLabel = "Volume";

        /// <summary>
        /// Display names of the four price fields. They are full phrases, unlike the short
        /// Open/High/Low/Close data names declared later.
        /// </summary>
        public const string g_sOpeningPriceDataName = "Opening Price";
        public const string g_sHighPriceDataName = "High Price";
        public const string g_sLowPriceDataName = "Low Price";
        public const string g_sClosingPriceDataName = "Closing Price";
        /// <summary>
        /// Upper-case attribute names for relative information and transformation name, written in
        /// the same style as the axis sub-attributes.
        /// </summary>
        public const string g_sRelInfo = "RELINFO";
        public const string g_sTransName = "TRANSNAME";

        /// <summary>
        /// g_sColorLabel has the same "Color" text as g_sColorDataName further down.
        /// </summary>
        public const string g_sUnits = "UNITS";
        public const int g_iNumSeriesChildren = 10;
        public const string g_sColorLabel = "Color";

        /// <summary>
        /// DO NOT CHANGE THIS IT BREAKS ROUND TRIP XML BELREVO CHARTS SAVED WITHOUT ID GENERATION
        /// </summary>
        public const string g_sFDSChartName = "FDSChart";

        /// <summary>
        /// Reads through AllPeriodData.Value, so the period table is created by the lazy wrapper on
        /// first use and not during type initialization. The result is typed as a mutable
        /// Dictionary, and PeriodStartDateToData is derived from whatever it holds when that index
        /// is first built.
        /// </summary>
        public static Dictionary<Period, PeriodData> PeriodDataDictionary => AllPeriodData.Value;

        /// <summary>
        /// Each read goes through StartDateToPeriod, a System.Lazy. With its default thread-safety
        /// mode the index is built exactly once, on first access, from PeriodDataDictionary, and
        /// later reads return that same dictionary.
        /// </summary>
        public static Dictionary<string, PeriodData> PeriodStartDateToData => StartDateToPeriod.Value;

        /// <summary>
        /// Prefix that ends with an empty identifier parameter. A caller appends the identifier
        /// directly after the final equals sign, and no escaping is done here.
        /// </summary>
        public const string g_sMarqueeNewsLink = "syvarel://belrevo/News?action=set_identifier&identifier=";

        /// <summary>
        /// Attribute name that holds where a Y axis is placed.
        /// </summary>
        public const string g_sYAxisPosition = "YAxisPosition";

        /// <summary>
        /// Describes the default price and volume chart by combining four constants: the default
        /// chart directory as Volume, the root "/" as Directory, the private chart name as Name and
        /// the chart file extension as Signature. All four are consts, so their later declaration
        /// has no effect. The object is created once, at type initialization.
        /// </summary>
        public static readonly FilePathInfo
            DefaultBelreVoPriceVolumeChart =
                new FilePathInfo
                {
                    Volume = DefaultBelreVoChartDirectory,
                    Directory = EmptyDirectory,
                    Name = DefaultBelreVoPriceVolumeChartName,
                    Signature = ChartFileExtension
                };

        /// <summary>
        /// Keys for a help module and a help topic, stored as a matching pair.
        /// </summary>
        public const string g_sOAHelpModuleKey = "OAHelpModule";
        public const string g_sOAHelpTopicKey = "OAHelpTopic";

        /// <summary>
        /// DO NOT CHANGE THIS IT BREAKS ROUND TRIP XML BELREVO CHARTS SAVED WITHOUT ID GENERATION
        /// </summary>
        public const string g_sFakeSeriesGroupId = "False Series Group";

        /// <summary>
        /// Series type names. The value of g_sPriceSeriesTypeName is the same text as
        /// g_sPriceLabel, and the volume type shares its text with g_sVolumeLabel.
        /// </summary>
        public const string g_sPriceSeriesTypeName = "Price";
        public const string g_sVolumeSeriesTypeName = "Volume";

        // As per Quality-Center 207179
        public const string g_sDefaultSeriesTypeName = "ICS Series";
        /// <summary>
        /// Series type names used for return and yield series.
        /// </summary>
        public const string g_sTotalReturnSeriesTypeName = "Total Return";

        // Asper Quality-Center 1266016
        public const string g_sYieldToMaturityTypeName = "Yield to Maturity";

        /// <summary>
        /// Series type name for the valuation line. Its text is unrelated to the constant name, so
        /// look it up by the constant and never by guessing the text.
        /// </summary>
        public const string g_sValuationLineSeries = "Uber Reference Line";

        /// <summary>
        /// The two affinity values differ in case. One is all upper case and the other all lower
        /// case, so a case-sensitive comparison tells them apart.
        /// </summary>
        public const string DrawingToolsTickerUnacceptableAffinity = "DRAWINGTOOLSTICKERUNACCEPTABLEAFFINITY";
        public const string DrawingToolsNoTickerAffinity = "notickeraffinity";

        /// <summary>
        /// Default text for a new text box. The embedded newline splits it into two lines of
        /// instructions.
        /// </summary>
        public const string TextBoxDefaultText = "Double-click to edit text.\nRight-click to edit options.";

        public const string g_sLabel = "Label";

        #endregion IC Attribute Names

        #region Other strings

        /// <summary>
        /// Used to tell if a thrown exception contained an out-of-date template version Xml attribute
        /// </summary>
        public const string TemplateVersionExceptionMessage = "Incompatible template version";

        #endregion Other strings

        #region Provided by FDSChart

        // Candlesticks: Bars contain high and low as the only numerical FDSDataSetElement attributes
        //      to override in order to do price valuations
        public const string High1FieldName = "HIGH_1";

        public const string Low1FieldName = "LOW_1";

        // Bars contain the closing price (Last_1) as the only numerical FDSDataSetElement attribute
        // to override in order to do price valuations
        public const string Last1FieldName = "LAST_1";

        // The volume widget has the volume field name 'Cum_Vol'
        public const string CumVolFieldName = "CUM_VOL";

        // These are the field names that FDSChart is hard coded to parse to create a crosshair tooltip
        // based on the ID widget the mouse hovered over.
        public const string LastTime1FieldName = "LAST_TIME_1";

        public const string LastDate1FieldName = "LAST_DATE_1";

        #endregion Provided by FDSChart

        #region valuation attribute values

        /// <summary>
        /// This string shows what the valid Valuation Line series types are
        /// </summary>
        public const string g_sIDWidgetTypes =
               "PORT EQUITY CA_MUT IND MUT XRATES COU YIELD " +
               "COMM FUT ETF DEBT_ALL DEBT_MUNI OPT OPX CDS_INDICES TULLET_RATES";

        /// <summary>
        /// Index mode values. Each is a single upper-case word, compared as text.
        /// </summary>
        public const string g_sIndexValue = "VALUE";

        public const string g_sIndexPrice = "PRICE";

        public const string g_sIndexPrimaryID = "PRIMARY_ID";

        public const string g_sIndexStart = "START";

        public const string g_sIndexCustom = "CUSTOM";

        /// <summary>
        /// The three relation modes for a relative series, stored as upper-case words.
        /// </summary>
        public const string g_sRelNormal = "NORMAL";
        public const string g_sRelDivide = "DIVIDE";
        public const string g_sRelSubtract = "SUBTRACT";

        /// <summary>
        /// Booleans written as upper-case text. Code that parses them has to compare against these
        /// exact strings and not rely on bool.Parse casing.
        /// </summary>
        public const string g_sTrue = "TRUE";
        public const string g_sFalse = "FALSE";

        /// <summary>
        /// Labels for ID and formula choices. Each is a display phrase with spaces.
        /// </summary>
        public const string g_sPrimaryID = "Primary ID";
        public const string g_sRelativeID = "Relative ID";

        public const string g_sNone = "None";
        public const string g_sSeriesID = "Series ID";
        public const string g_sNotAFormula = "Not a Formula";

        public const string g_sCustomId = "Custom ID";

        /// <summary>
        /// Used to overwrite the varID variable in the primary series header of FQLDataUpdate
        /// </summary>
        public const string g_sID = "varID";

        /// <summary>
        /// Like the documented neighbors, each var-prefixed constant names a placeholder token in
        /// formula or template text. The value identifies which token is overwritten, so it must
        /// match the template spelling exactly.
        /// </summary>
        public const string g_sID_NAME = "varID_NAME";

        public const string g_sREL_PASS_ID = "varREL_PASS_ID";

        public const string g_sDEFAULT_TICKER = "varDEFAULT_TICKER";

        public const string g_sDB = "varDB";

        public const string g_sSD = "varSD";

        public const string g_sED = "varED";

        public const string g_sFRQ = "varFRQ";

        /// <summary>
        /// Comma-joined copy of g_sSD, g_sED and g_sFRQ in that order. The literal repeats their
        /// text, so renaming any of the three requires updating this string as well.
        /// </summary>
        public const string g_sSEF = "varSD,varED,varFRQ";

        public const string g_sCCY = "varCCY";

        public const string g_sSPL = "varSPL";

        public const string g_sSPN = "varSPN";

        public const string g_sTMZ = "varTMZ";

        public const string g_sRET = "varRET";

        public const string g_sCAL = "varCAL";

        public const string g_sWGT = "varWGT";

        /// <summary>
        /// Zoom start and end dates are followed by zoom start and end times, so the four zoom
        /// tokens cover both the date and the time of each end of the range.
        /// </summary>
        public const string g_sZOOM_SD = "varZOOM_SD";

        public const string g_sZOOM_ED = "varZOOM_ED";

        public const string g_sZOOM_ST = "varZOOM_ST";

        public const string g_sZOOM_ET = "varZOOM_ET";

        public const string g_sREL_BM = "varREL_BM";

        public const string g_sREL_BM_NAME = "varREL_BM_NAME";

        /// <summary>
        /// The value of this constant is "varRelativeCalcMethod", whose style differs from the
        /// upper-case tokens around it. The value is what gets matched, not the constant name.
        /// </summary>
        public const string g_sREL_CALC_METHOD = "varRelativeCalcMethod";

        /// <summary>
        /// Used to find the current currency used in a series
        /// </summary>
        public const string g_sBM_CCY = "varBM_CCY";

        /// <summary>
        /// Used to overwrite the varREL_VAL variable in FDLDataFormatReferenceCalcs
        /// </summary>
        public const string g_sREL_VAL = "varREL_VAL";

        /// <summary>
        /// Used to overwrite the varREL_DATA variable in FDLDataFormatReferenceCalcs
        /// </summary>
        public const string g_sREL_DATA = "varREL_DATA";

        /// <summary>
        /// Used to overwrite the varINDEX_VALUE variable in FDLCustomIndex
        /// </summary>
        public const string g_sINDEX_VALUE = "varINDEX_VALUE";

        /// <summary>
        /// Used to overwrite the varINDEX_TICKER variable in FDLCustomIndex
        /// </summary>
        public const string g_sINDEX_TICKER = "varINDEX_TICKER";

        /// <summary>
        /// Used to overwrite the varINDEX_DATE variable in FDLCustomIndex
        /// </summary>
        public const string g_sINDEX_DATE = "varINDEX_DATE";

        /// <summary>
        /// Used to overwrite the DATA_MODE variable in FDL*Update.txt
        /// </summary>
        public const string g_sDATAMODE = "varDATAMODE";

        /// <summary>
        /// Used to overwrite the varBENCHMARK_TICKER in various FDL. This is NOT
        /// the FQL for the benchmark, use varREL_BM for the benchmark FQL!
        /// </summary>
        public const string g_sBENCHMARK_TICKER = "varBENCHMARK_TICKER";

        /// <summary>
        /// Used to overwrite varCOMPARE_TO_TICKERS in FDL.COMPARE_TO_TICKERS.txt
        /// </summary>
        public const string g_sCOMPARE_TO_TICKERS = "varCOMPARE_TO_TICKERS";

        /// <summary>
        /// Token for the default save choice.
        /// </summary>
        public const string g_sDEFAULT_SAVE = "varDEFAULT_SAVE";

        /// <summary>
        /// For the index value radio button in the index dialog
        /// </summary>
        public const string g_sINDEX_VALUE_RADIO = "varINDEX_VALUE_RADIO";

        /// <summary>
        /// For the match date radio button in the index dialog
        /// </summary>
        public const string g_sINDEX_DATE_RADIO = "varINDEX_DATE_RADIO";

        /// <summary>
        /// For the calc method radio button in the benchmark dialog
        /// </summary>
        public const string g_sREL_CALC_RADIO = "varREL_CALC_RADIO";

        /// <summary>
        /// Used to overwrite varPRICE_DB in FDL.DIVADJ.txt
        /// </summary>
        public const string g_sPRICE_DB = "varPRICE_DB";

        /// <summary>
        /// Used to overwrite varESTIMATE_DB in FDL.ESTIMATE.txt
        /// </summary>
        public const string g_sESTIMATE_DB = "varESTIMATE_DB";

        /// <summary>
        /// Counterpart to the price and estimate database tokens above, used for the fundamental
        /// database.
        /// </summary>
        public const string g_sFUNDAMENTAL_DB = "varFUNDAMENTAL_DB";

        /// <summary>
        /// Used to replace the {PERIOD_NAME} tag in the headers of the FDL files
        /// </summary>
        public const string g_sPERIOD_NAME = "varPERIOD_NAME";

        /// <summary>
        /// Series short name to overwrite the varSeriesShortName in the FDL files
        /// </summary>
        public const string g_sSeriesShortName = "varSeriesShortName";

        /// <summary>
        /// Calendar names. FIVEDAY is the default and LOCAL is the alternative the code names
        /// explicitly.
        /// </summary>
        public const string g_sDefaultCalendar = "FIVEDAY";
        public const string LocalCalendar = "LOCAL";
        /// <summary>
        /// Settings keys all start with "ICS$". Their stored names are part of saved settings, so
        /// changing any value means a saved setting is no longer found under its old key.
        /// </summary>
        public const string g_sDefaultBenchmark = "ICS$DEFAULT_BENCHMARK";
        public const string g_sNetSharesMonths = "ICS$NET_SHARES_INSIDER_MONTHS";
        public const string g_sTopToolbar = "ICS$SHOW_TOP_TOOLBAR";
        public const string g_sBotToolbar = "ICS$SHOW_BOTTOM_TOOLBAR";
        public const string g_sSplitAdj = "ICS$SPLIT_ADJUSTED";
        public const string g_sSpinAdj = "ICS$SPINOFF_ADJUSTED";
        public const string g_sTrackball = "ICS$TRACKBALL_SETTING";
        public const string g_sMousePointer = "ICS$MOUSE_POINTER_SETTING";
        public const string g_sCrosshair = "ICS$CROSSHAIR_SETTING";
        public const string g_sSnapToSeries = "ICS$SNAP_TO_SERIES_SETTING";
        public const string g_sTrackballCrosshairRadio = "ICS$TRACKBALL_CROSSHAIR_RADIO";
        public const string g_sSeriesColors = "ICS$SERIES_COLORS_FLAG";
        public const string g_sSnapDrawingToolsToSeries = "ICS$SNAP_DRAWING_TOOLS_TO_SERIES";
        public const string g_sUserTypedBenchmark = "ICS$USER_BENCHMARK";
        public const string g_sChartListShowing = "ICS$CHARTLIST_SHOWING";
        public const string g_sOpenLHPByDefault = "ICS$OPEN_LHP_BY_DEFAULT";
        public const string g_sPromptToSave = "ICS$PROMPT_TO_SAVE";
        public const string g_sFSByDefault = "ICS$UPGRAGE_TO_FS_BY_DEFAULT";
        public const string g_sPriceDrawstyle = "ICS$PRICE_DRAWSTYLE";
        public const string g_sPromptToDeleteChartlist = "ICS$PROMP_TO_DELETE_CHARTLIST";
        public const string g_sCalendar = "ICS$CALENDAR";
        public const string g_sCalendar_name = "ICS$CALENDARNAME";

        #endregion valuation attribute values

        /// <summary>
        /// Attribute name under which g_sProplistVersion is written.
        /// </summary>
        public const string g_sVersion = "Version";

        /// <summary>
        /// DO NOT CHANGE THIS IT BREAKS ROUND TRIP XML BELREVO CHARTS SAVED WITHOUT ID GENERATION
        /// </summary>
        public const string g_sProplistVersion = "1";

        /// <summary>
        /// Values are explicit, so reordering the members does not change the numbers that any
        /// stored or compared setting level uses.
        /// </summary>
        public enum SettingsLevel_t
        {
            APP_LEVEL = 0,
            WS_LEVEL = 1,
        }

        /// <summary>
        /// Handler type that receives one list of chart attributes and returns nothing. The name
        /// states that the same shape serves both setting and removing properties.
        /// </summary>
        public delegate void SetOrRemovePropertiesHandler(IList<ChartAttribute> props);

        /// <summary>
        /// Same text as DefaultBelreVoChartDirectory further down. The two constants carry the same
        /// directory name.
        /// </summary>
        public const string g_sBelrevoDir = "Ics_charts:";

        /// <summary>
        /// Labels for the three chart list edit modes.
        /// </summary>
        public const string g_sBelrevoChartlistEditModeLabel = "BelreVo Charts";
        public const string g_sClientChartlistEditModeLabel = "Client Charts";
        public const string g_sPersonalChartlistEditModeLabel = "Personal Charts";

        /// <summary>
        /// Prefix that ends in a colon and a space, so a chart list name can be appended directly.
        /// </summary>
        public const string g_sChartlist = "Chart List: ";

        /// <summary>
        /// Formula text that ends with a semicolon, like g_naFormula.
        /// </summary>
        public const string g_sFQLNameFormula = "FWC_SEC_NAME();";

        /// <summary>
        /// The three kinds of benchmark, stored as display words.
        /// </summary>
        public const string g_sUserBenchmark = "User";
        public const string g_sDynamicBenchmark = "Benchmark";
        public const string g_sItemBenchmark = "Item";

        /// <summary>
        /// Prefix that ends in "=", so the draw style value is appended directly with no separator.
        /// </summary>
        public const string g_sDrawStyleAtt = "DrawStyle=";

        /// <summary>
        /// Dialog captions for property editor messages, one for errors and one for information.
        /// </summary>
        public const string PropertyErrorCaption = "Property Editor Error";
        public const string PropertyInfoCaption = "Property Editor";

        /// <summary>
        /// File reference written as a directory name with a colon, followed by the file name, the
        /// same "dir:" style used by the directory constants.
        /// </summary>
        public const string g_sRTFSLimit = "ICS_CHARTS:IC_RT_FS_LIMIT.txt";

        /// <summary>
        /// Yield display choices. g_sYield is also the token that fills the quoted last argument of
        /// g_sYieldFQL below.
        /// </summary>
        public const string g_sYieldSpread = "Spread";
        public const string g_sYield = "Yield";

        /// <summary>
        /// The formula takes the start date, end date and frequency tokens, an empty fourth
        /// argument and a quoted yield option as its fifth.
        /// </summary>
        public const string g_sYieldFQL = "FG_YIELD(VARSD,VARED,VARFRQ,,'VARYIELD')";

        /// <summary>
        /// Token for the spread or yield option that goes into the yield formula.
        /// </summary>
        public const string g_sSpreadOption = "varYIELD";

        public const string g_sTickerCurrency = "PCURR_ISO";

        /// <summary>
        /// Both date formulas pass the same value as both arguments: the zoom end date in one and
        /// the current moment in the other.
        /// </summary>
        public const string g_sZoomED_Date = "DATE_YYYYMMDD(varZOOM_ED,varZOOM_ED)";
        public const string g_sNOW_Date = "DATE_YYYYMMDD(NOW,NOW)";

        // FDSChart content
        public const string g_sMenuStart = "<FDSChartMenu>";
        /// <summary>
        /// Menu text is an XML fragment. Items go between g_sMenuStart and g_sMenuEnd, and
        /// g_sMenuSeparator is a self-closing element placed between items.
        /// </summary>
        public const string g_sMenuSeparator = "<Separator/>";
        public const string g_sMenuEnd = "</FDSChartMenu>";

        /// <summary>
        /// Short data names for date, OHLC, color, volume and price columns. Several of them repeat
        /// the text of label constants declared earlier.
        /// </summary>
        public const string g_sDateDataName = "Date";
        public const string g_sOpenDataName = "Open";
        public const string g_sHighDataName = "High";
        public const string g_sLowDataName = "Low";
        public const string g_sCloseDataName = "Close";
        public const string g_sColorDataName = "Color";
        public const string g_sVolumeDataName = "Volume";
        public const string g_sPriceDataName = "Price";

        /// <summary>
        /// Default data name, a distinct text from the series and plot defaults.
        /// </summary>
        public const string g_sDefaultDataName = "ICS Data";

        /// <summary>
        /// g_sPlot is the upper-case attribute word. The three plot type names that follow are
        /// display phrases.
        /// </summary>
        public const string g_sPlot = "PLOT";
        public const string g_sDefaultPlotTypeName = "ICS Plot";
        public const string g_sPricePlotTypeName = "Price Plot";
        public const string g_sZoomPlotTypeName = "Zoom Plot";

        /// <summary>
        /// Series volume type name.  This is what shows up in the "Add Series" dialog.
        /// </summary>
        public const string g_sVolumePlotTypeName = "Volume Plot";

        /// <summary>
        /// 17905: Use this instead of the g_sVolumePlotTypeName when adding a chart series of volume!
        /// (The global variable g_sVolumePlotTypeName conflicts with the localized SeriesType GrowGroup
        /// so a 'workaround' was to refer to a plot type with the literal value (formerly "Volume Plot").
        /// </summary>
        public const string g_sVolumePlotName = "FDSVolumePlot";

        /// <summary>
        /// Literal plot name, the price counterpart of g_sVolumePlotName.
        /// </summary>
        public const string g_sPricePlotName = "FDSPricePlot";

        /// <summary>
        /// Used to mark when no FQL has been mapped to an LHP row with the LHP mapping dialog.
        /// </summary>
        public const string g_sNoopFQLCode = "<NOOP>";

        /// <summary>
        /// Formula that takes the standard start, end and frequency tokens. It is written in the
        /// var-prefixed form of those tokens.
        /// </summary>
        public const string
            g_naFormula = "FG_NA(varSD,varED,varFRQ);";

        /// <summary>
        /// Used to look up variables associated with custom indexes
        /// </summary>
        public const string FDS_STATS = "FDS_STATS";

        /********************************
         * Constants Used By FDLDateLine
         * ICStd/Charts/These/NodeConstants.fs
         */
        public const string IcsDateStringFormat = "yyyyMMdd";
        /// <summary>
        /// Upper-case series marker in the same style as g_sPlot.
        /// </summary>
        public const string g_sSeries = "SERIES";

        /********************************
         * Important FDL Series Configuration File Variables...
         */
        public const string g_sYieldCurveSeriesTypeName = "Yield Curve";
        /// <summary>
        /// Yield curve names. The data source name carries its own text in parentheses, separate
        /// from the series and plot type names.
        /// </summary>
        public const string g_sYieldCurveLegacySeriesTypeName = "Yield Curve Legacy";
        public const string g_sYieldCurveDataSourceName = "yieldcurve(2.0)";
        public const string g_sYieldCurveSpreadSeriesTypeName = "Yield Curve Spread";
        public const string g_sYieldCurveSpreadLegacySeriesTypeName = "Yield Curve Spread Legacy";
        public const string g_sYieldCurveSpreadPlotTypeName = "Yield Curve Spread Plot";

        // When sent to the ICS_ADVANCED_SNAP directory, we expect certain
        // variables to be returned. Here are the constants for those variables.
        public const string g_sFQLPrefix = "FQL=";
        /// <summary>
        /// Each prefix ends with "=", so the returned value follows right after it on the same line
        /// of text.
        /// </summary>
        public const string g_sFreqPrefix = "FREQ=";
        public const string g_sNeedsTickerPrefix = "NEEDSTICK=";

        // BelreVo Chart crosshair 179293.  DO NOT change this -- GANAPP doesn't handle
        // a variable number of axes in the Y-1 axis area since ICS_IndexManipulation.Xq
        // is hardcoded to only work in the static axes areas
        public const int MAX_NUM_AXES = 50;

        // Chart Item names for GANAPP parameters.
        public const string Ticks = "Ticks";

        /// <summary>
        /// While we're saving chart in LocateDriftProxy (mid-drag and drop) -- We keep track
        /// of what chart (before) we're saving. This way, we can load that "manual save point"
        /// without worrying about user saving or prompting to save in mid-drag
        /// </summary>
        public const string InitialChartDocumentKey = "ICS$INITIAL_CHART_DOCUMENT";

        /// <summary>
        /// Key under which the initial styleset XML is stored, paired with
        /// g_sInitialStylesetNameKey below.
        /// </summary>
        public const string g_sInitialStylesetXMLKey = "ICS$INITIAL_STYLESET_XML";

        /// <summary>
        /// The name of the styleset
        /// </summary>
        public const string g_sInitialStylesetNameKey = "ICS$INITIAL_STYLESET_NAME";

        /// <summary>
        /// Keys for the default styleset and for the recently changed charts and chart lists.
        /// </summary>
        public const string g_sDefStylesetKey = "ICS$DEFAULT_STYLESET";

        public const string g_sRecentlyChangedChartsKey = "ICS$RECENTLY_CHANGED_CHARTS_KEY";

        public const string g_sRecentlyChangedChartlistsKey = "ICS$RECENTLY_CHANGED_CHARTLISTS_KEY";

        /// <summary>
        /// Flag key recording whether the last opened chart list was the all-charts view.
        /// </summary>
        public const string g_sLastOpenedChartlistWasAllCharts = "ICS$LAST_OPENED_CHARTLIST_WAS_ALL_CHARTS_KEY";

        /// <summary>
        /// These store the personalized chart template and chart list from before an OA was run.
        /// </summary>
        public const string g_sWSCurrentTemplate = "ICS_WS_CURRENT_TEMPLATE";

        /// <summary>
        /// Stored alongside g_sWSCurrentTemplate under the same "ICS_WS_" prefix.
        /// </summary>
        public const string g_sWSCurrentChartlist = "ICS_WS_CURRENT_CHARTLIST";

        /// <summary>
        /// Default chart and chart list keys. g_sDefaultChartlistViewAll is a stored value, not a
        /// key, and has no "ICS$" prefix.
        /// </summary>
        public const string g_sDefaultChartKey = "ICS$DEFAULT_CHART";
        public const string g_sDefaultChartlistKey = "ICS$DEFAULT_CHARTLIST";
        public const string g_sDefaultChartlistViewAll = "VIEWALL_CHARTLIST";
        public const string g_sChartlistColWidth = "ICS$CHARTLIST_COLUMN_WIDTH";
        public const string g_sChartlistIsExpanded = "ICS$CHARTLIST_EXPANDED_BOOL";

        /// <summary>
        /// Keys for cache lifetime and cache mode.
        /// </summary>
        public const string g_sDefaultCacheMaxLife = "ICS$DEFAULT_CACHE_MAX_LIFE";
        public const string g_sDefaultCacheMode = "ICS$DEFAULT_CACHE_MODE";

        /// <summary>
        /// SHOW_GAP has no "ICS$" prefix, unlike the frequency widget size key next to it.
        /// </summary>
        public const string g_sShowGap = "SHOW_GAP";
        public const string g_sCurrentFreqWidgetSize = "ICS$FREQUENCY_WIDGET_SIZE_SETTING";

        public const int g_iLocalMarketIndexItemTicker = 33001;

        // We need to map from ICS date time to FDSChart DateTime.  The difference between these two
        // formats is that ICS Chart (and FDSChart?) represents a date time as the double number of
        // days since January 1 1900 at midnight.  So FDSChart's day 2 is January 2 1900 at 00:00:00:000.
        // The Microsoft "datetimes" framework type represents dates in a similar way, but with the
        // reference to DateTime.MinDate (00:00:00:00 CE Jan 1). To determine the microsoft datetime equivalent
        // one might simply use the MinDate.Value.AddDays([fdschartOrICSDateTime]) ... (which I'm pretty sure
        // might be the way we CONVERT(dates)). Note that the convert dates function throws out the HOURS
        // info, whereas converting datetimes DOES keep hours/minute/seconds information.
        //
        // so to convert from a FDSChart datetime into a ICS datetime, we would simply SUBTRACT 2 from
        // a FDSChart datetime value (the double) to get an ICS datetime value.
        public const int g_iFDSChartJulianDateOffset = 2;
        /// <summary>
        /// Sentinel value for a chart date that is not set. With the offset of 2 described above, a
        /// chart value of 45000 maps to 44998, while the sentinel stays a distinct negative value.
        /// </summary>
        public const int g_iInvalidFDSChartDate = -1;

        /// <summary>
        /// Directory names end with a colon so that a path can be appended to them. EmptyDirectory
        /// is "/" and stands for the root below such a directory.
        /// </summary>
        public const string BelreVoDirectory = "BelreVo:";
        public const string SuperClientDirectory = "Super_client:";
        public const string ClientDirectory = "Client:";
        public const string PersonalDirectory = "Personal:";
        /// <summary>
        /// The non-existing form starts with "*" and differs in text from the displayed form, so
        /// the internal marker never equals what the user sees.
        /// </summary>
        public const string NonExistingNewChartDirectory = "*NEW_CHART:";
        public const string DisplayNewChartDirectory = "NEW CHART:";
        public const string DefaultBelreVoChartDirectory = "Ics_charts:";

        public const string EmptyDirectory = "/";
        /// <summary>
        /// Private, and used only to build DefaultBelreVoPriceVolumeChart above.
        /// </summary>
        private const string DefaultBelreVoPriceVolumeChartName = "Price Volume";

        /// <summary>
        /// Each extension includes its leading dot, so it can be appended to a name as is.
        /// </summary>
        public const string ChartFileExtension = ".ICS_CHART";
        public const string WorkingChartFileExtension = ".ICS_WSREFC";
        public const string ChartlistFileExtension = ".ICS_CL";
        public const string StylesetFileExtension = ".XMLSS";

        /// <summary>
        /// The low band text ends in "Lo", not "Low". Match against the constant and not against
        /// the field name.
        /// </summary>
        public const string BollingerBandAvg = "Bollinger Band Avg";
        public const string BollingerBandHi = "Bollinger Band Hi";
        public const string BollingerBandLow = "Bollinger Band Lo";

        #region Summary File Globals ********************************

        #region ICS Product Version stuff

        /// <summary>
        /// Chart Major, Minor, Build, and Revision.
        /// Assembly version, to be shown in the COM (right
        /// click) menu of the desktop
        /// </summary>
        public const int MajorVersion = 6;

        /// <summary>
        /// Together with MajorVersion and Build, this forms Versions.Current.
        /// </summary>
        public const int MinorVersion = 9;

        /// <summary>
        /// Fixed version values to compare saved data against. Current is 6.9.0, and for example
        /// Current &gt;= AddedReportViewInfo holds because 9 &gt; 7 at equal major 6.
        /// </summary>
        public static class Versions
        {
            /// <summary>
            /// Passes Build as the third part, so the Revision constant declared below is not part
            /// of Current. With Build at 0, Current is 6.9.0.
            /// </summary>
            public static readonly VersionInfo
                Current =
                    new VersionInfo(
                        MajorVersion,
                        MinorVersion,
                        Build);

            /// <summary>
            /// The version after which the drawing tool parent chain was fixed, after which
            /// we should ensure that the lowest drawing parent in a series.childparent chain is the series
            /// </summary>
            public static readonly VersionInfo
                FixedIncestuouslyTaintedSeriesDrawingToolParentChain =
                    new VersionInfo(6, 5, 0);

            /// <summary>
            /// The version that moves the Supports Ticker value to the Data Item Definition
            /// </summary>
            public static readonly VersionInfo
                MovedSupportsTickerToDataItemDefinition =
                    new VersionInfo(6, 5, 0);

            /// <summary>
            /// Threshold version 6.7.0. It lies between the 6.5.0 thresholds above and Current.
            /// </summary>
            public static readonly VersionInfo
                AddedReportViewInfo =
                    new VersionInfo(6, 7, 0);
        }

        /// <summary>
        /// Immutable three-part version. The fields are readonly and set only in the constructor.
        /// default(VersionInfo) is 0.0.0, which compares lower than every threshold version in
        /// Versions.
        /// </summary>
        public struct VersionInfo
        {
            /// <summary>
            /// Backing fields exposed through the read-only properties below.
            /// </summary>
            private readonly int _major;
            private readonly int _minor;
            private readonly int _revision;

            public int Major => _major;

            public int Minor => _minor;

            public int Revision => _revision;

            /// <summary>
            /// Returns -1.-1.-1, which is lower than any version with a non-negative major part.
            /// For example, it is less than 0.0.0 because -1 &lt; 0 at the major part.
            /// </summary>
            public static VersionInfo
                GetInvalidVersionInfo()
                => new VersionInfo(-1, -1, -1);

            /// <summary>
            /// Stores the three parts as given. No range check is made, so negative parts such as
            /// those in the invalid value are allowed.
            /// </summary>
            public VersionInfo(
                int major,
                int minor,
                int revision)

            {
                _major = major;
                _minor = minor;
                _revision = revision;
            }

            /// <summary>
            /// Value equality: true only when the object is a VersionInfo and all three parts
            /// match. A null or any other type gives false. 6.5.0 equals 6.5.0 but not 6.5.1.
            /// </summary>
            public override bool
                Equals(
                    object obj)
            {
                if (obj is VersionInfo objInfo)
                {
                    return Major == objInfo.Major &&
                        Minor == objInfo.Minor &&
                        Revision == objInfo.Revision;
                }

                return false;
            }

            /// <summary>
            /// Combines the parts with multiply and XOR. Multiplication binds tighter than ^, so
            /// 6.9.0 gives 6*17=102, 102^9=111, 111*17=1887, and 1887^0=1887. Equal versions always
            /// give equal hashes, as Equals requires.
            /// </summary>
            public override int
                GetHashCode()
                => ((Major * 17 ^ Minor) * 17 ^ Revision);

            /// <summary>
            /// Calls the static object.Equals, which boxes both values. Neither box is null, so it
            /// passes on to the Equals override above, and the result is part-by-part equality.
            /// </summary>
            public static bool operator ==(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return Equals(lhs, rhs);
            }

            /// <summary>
            /// Negation of the same equality check, so != is always the opposite of ==.
            /// </summary>
            public static bool operator !=(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return !Equals(lhs, rhs);
            }

            /// <summary>
            /// Lexicographic order: major first, then minor, then the third part. 6.9.0 &gt; 6.5.0
            /// because the majors are equal and 9 &gt; 5, while 6.5.9 &gt; 7.0.0 is false because 6
            /// &lt; 7 decides it immediately.
            /// </summary>
            public static bool operator >(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return (lhs.Major > rhs.Major) ||
                    (
                        (lhs.Major == rhs.Major) &&
                        (
                            (lhs.Minor > rhs.Minor) ||
                            (
                                (lhs.Minor == rhs.Minor) &&
                                (lhs.Revision > rhs.Revision)
                            )
                        )
                    );
            }

            /// <summary>
            /// Mirror of operator &gt;, with every comparison reversed. For any two values, at most
            /// one of &lt;, &gt; and == is true.
            /// </summary>
            public static bool operator <(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return (lhs.Major < rhs.Major) ||
                    (
                        (lhs.Major == rhs.Major) &&
                        (
                            (lhs.Minor < rhs.Minor) ||
                            (
                                (lhs.Minor == rhs.Minor) &&
                                (lhs.Revision < rhs.Revision)
                            )
                        )
                    );
            }

            /// <summary>
            /// Equal or greater. For 6.7.0 &gt;= 6.7.0 the equality check alone already returns
            /// true.
            /// </summary>
            public static bool operator >=(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return (lhs == rhs) || (lhs > rhs);
            }

            /// <summary>
            /// Equal or less, built the same way as operator &gt;=.
            /// </summary>
            public static bool operator <=(
                VersionInfo lhs,
                VersionInfo rhs)
            {
                return (lhs == rhs) || (lhs < rhs);
            }
        }

        /// <summary>
        /// Build on/after Sept. 2, 2004
        /// </summary>
        public const int Build = 0;

        /// <summary>
        /// Separate from the third part of Versions.Current, which uses Build.
        /// </summary>
        public const int Revision = 0;

        #endregion ICS Product Version stuff

        #region Special column name globals

        /// <summary>
        /// Special column names, all upper-case identifiers.
        /// </summary>
        public const string g_sHighAnnotation = "HIGHANNOTATION";
        public const string g_sLowAnnotation = "LOWANNOTATION";
        public const string g_sSEC = "SEC";
        public const string g_sIRNText = "INTERNALRESEARCHNOTESTEXT";
        public const string g_sIRN = "INTERNALRESEARCHNOTES";

        #endregion Special column name globals

        #endregion Summary File Globals

        /// <summary>
        /// Period metadata for the range buttons: a settings key, a display name and a default
        /// enabled flag. The static constructor builds every instance and registers it in the three
        /// lookups, and the private constructor keeps other code from creating more.
        /// </summary>
        public class PeriodInfo
        {
            #region Constants

            /// <summary>
            /// Filled only by the static constructor, which C# runs before the first use of any
            /// static member of PeriodInfo. The property setter is private, but the dictionary
            /// itself is returned as a writable IDictionary.
            /// </summary>
            public static IDictionary<Period, PeriodInfo>
                LookupByPeriod { get; private set; } =
                    new Dictionary<Period, PeriodInfo>();

            /// <summary>
            /// Maps each settings key to its period. Every key that is registered is unique, so no
            /// entry overwrites another.
            /// </summary>
            public static IDictionary<string, PeriodInfo>
                LookupByEnabledStateKeyName { get; private set; } =
                    new Dictionary<string, PeriodInfo>();

            /// <summary>
            /// Maps each display name, such as "1 Year", to its period. The display text must stay
            /// unique among the registered periods.
            /// </summary>
            public static IDictionary<string, PeriodInfo>
                LookupByDisplayName { get; private set; } =
                    new Dictionary<string, PeriodInfo>();

            /// <summary>
            /// Show-button settings keys. g_sShowOneMinKey is declared, but the static constructor
            /// below registers no period under it.
            /// </summary>
            private const string g_sShowOneMinKey = "ICS$SHOW_ONEMIN_BUTTON";
            private const string g_sShowTwoDayKey = "ICS$SHOW_TWODAY_BUTTON";
            private const string g_sShowFiveDayKey = "ICS$SHOW_FIVEDAY_BUTTON";
            private const string g_sShowMTDKey = "ICS$SHOW_MTD_BUTTON";
            private const string g_sShowOneMonthKey = "ICS$SHOW_ONEMONTH_BUTTON";
            private const string g_sShowQTDKey = "ICS$SHOW_QTD_BUTTON";
            private const string g_sShowThreeMonthKey = "ICS$SHOW_THREEMONTH_BUTTON";
            private const string g_sShowFiveMonthKey = "ICS$SHOW_FIVEMONTH_BUTTON";
            private const string g_sShowSixMonthKey = "ICS$SHOW_SIXMONTH_BUTTON";
            private const string g_sShowYTDKey = "ICS$SHOW_YTD_BUTTON";
            private const string g_sShowOneYearKey = "ICS$SHOW_ONEYEAR_BUTTON";
            private const string g_sShowTwoYearKey = "ICS$SHOW_TWOYEAR_BUTTON";
            private const string g_sShowThreeYearKey = "ICS$SHOW_THREEYEAR_BUTTON";
            private const string g_sShowFiveYearKey = "ICS$SHOW_FIVEYEAR_BUTTON";
            private const string g_sShowTenYearKey = "ICS$SHOW_TENYEAR_BUTTON";
            private const string g_sShowFifteenYearKey = "ICS$SHOW_FIFTEENYEAR_BUTTON";
            private const string g_sShowTwentyYearKey = "ICS$SHOW_TWENTYYEAR_BUTTON";
            private const string g_sShowThirtyYearKey = "ICS$SHOW_THIRTYYEAR_BUTTON";
            private const string g_sShowAllKey = "ICS$SHOW_ALL_BUTTON";
            private const string g_sShowCustomKey = "ICS$SHOW_CUSTOM_BUTTON";

            #endregion Constants

            #region Properties

            /// <summary>
            /// Period is set by the constructor. The other three properties are set right after
            /// construction in the static constructor. IsEnabledByDefault stays false unless it is
            /// set to true there.
            /// </summary>
            public Period Period { get; private set; }
            public string EnabledStateKeyName { get; private set; }
            public string DisplayName { get; private set; }
            public bool IsEnabledByDefault { get; private set; }

            #endregion Properties

            #region Constructor

            /// <summary>
            /// Registers 18 periods. Each one is stored under its period, its settings key and its
            /// display name. Indexer assignment is used, so a repeated key would replace the
            /// earlier entry instead of throwing. Nine of them are enabled by default: Custom,
            /// FiveYear, OneYear, SixMonth, TenYear, ThirtyYear, TwentyYear, TwoYear and Ytd.
            /// </summary>
            static PeriodInfo()
            {
                // A single variable is reused for each period. Each block must assign a new
                // instance to it before setting properties, or it would change the previous
                // period.
                PeriodInfo temp = null;

                // Custom is enabled by default, so every lookup returns IsEnabledByDefault true
                // for it.
                temp = new PeriodInfo(Period.Custom);
                temp.EnabledStateKeyName = g_sShowCustomKey;
                temp.DisplayName = "Custom Range";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                // No IsEnabledByDefault line, so this period keeps the default false, as do
                // FiveDay, FiveMonth, Mtd, OneMonth, Qtd, ThreeMonth, ThreeYear and TwoDay.
                temp = new PeriodInfo(Period.FifteenYear);
                temp.EnabledStateKeyName = g_sShowFifteenYearKey;
                temp.DisplayName = "15 Year";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.FiveDay);
                temp.EnabledStateKeyName = g_sShowFiveDayKey;
                temp.DisplayName = "5 Days";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.FiveMonth);
                temp.EnabledStateKeyName = g_sShowFiveMonthKey;
                temp.DisplayName = "5 Months";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.FiveYear);
                temp.EnabledStateKeyName = g_sShowFiveYearKey;
                temp.DisplayName = "5 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.Mtd);
                temp.EnabledStateKeyName = g_sShowMTDKey;
                temp.DisplayName = "Month-to-Date";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.OneMonth);
                temp.EnabledStateKeyName = g_sShowOneMonthKey;
                temp.DisplayName = "1 Month";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.OneYear);
                temp.EnabledStateKeyName = g_sShowOneYearKey;
                temp.DisplayName = "1 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.Qtd);
                temp.EnabledStateKeyName = g_sShowQTDKey;
                temp.DisplayName = "Quarter-to-Date";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.SixMonth);
                temp.EnabledStateKeyName = g_sShowSixMonthKey;
                temp.DisplayName = "6 Months";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.TenYear);
                temp.EnabledStateKeyName = g_sShowTenYearKey;
                temp.DisplayName = "10 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.ThirtyYear);
                temp.EnabledStateKeyName = g_sShowThirtyYearKey;
                temp.DisplayName = "30 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.ThreeMonth);
                temp.EnabledStateKeyName = g_sShowThreeMonthKey;
                temp.DisplayName = "3 Months";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.ThreeYear);
                temp.EnabledStateKeyName = g_sShowThreeYearKey;
                temp.DisplayName = "3 Year";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.TwentyYear);
                temp.EnabledStateKeyName = g_sShowTwentyYearKey;
                temp.DisplayName = "20 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.TwoDay);
                temp.EnabledStateKeyName = g_sShowTwoDayKey;
                temp.DisplayName = "2 Days";
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.TwoYear);
                temp.EnabledStateKeyName = g_sShowTwoYearKey;
                temp.DisplayName = "2 Year";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;

                temp = new PeriodInfo(Period.Ytd);
                temp.EnabledStateKeyName = g_sShowYTDKey;
                temp.DisplayName = "Year-to-Date";
                temp.IsEnabledByDefault = true;
                LookupByPeriod[temp.Period] = temp;
                LookupByEnabledStateKeyName[temp.EnabledStateKeyName] = temp;
                LookupByDisplayName[temp.DisplayName] = temp;
            }

            /// <summary>
            /// Private, so instances come only from the static constructor, and the lookups hold
            /// every PeriodInfo that exists.
            /// </summary>
            private PeriodInfo(Period period)
            {
                Period = period;
            }

            #endregion Constructor
        }

        /// <summary>
        /// Table of 24 periods, built by a collection initializer that calls Add. A repeated Period
        /// key would therefore throw when the table is first built. The day entries pass an offset
        /// one less than their day count, for example TwoDay uses "-1D" and TenDay uses "-9D",
        /// while OneDay uses "NOW" and Custom passes null in that position.
        /// </summary>
        private static readonly BelreVo.Utilities.Atlas.Lazy<Dictionary<Period, PeriodData>> AllPeriodData =
            new Lazy<Dictionary<Period, PeriodData>>(() => new Dictionary<Period, PeriodData>
                    {
                        {
                            Period.OneDay, new PeriodData(
                                Period.OneDay,
                                "NOW",
                                GeneralResources.OneDay,
                                "ICS$SHOW_ONEDAY_BUTTON",
                                true,
                                true,
                                "1d")
                        },
                        {
                            Period.TwoDay, new PeriodData(
                                Period.TwoDay,
                                "-1D",
                                GeneralResources.TwoDay,
                                "ICS$SHOW_TWODAY_BUTTON",
                                true,
                                true,
                                "2d")
                        },
                        {
                            Period.ThreeDay, new PeriodData(
                                Period.ThreeDay,
                                "-2D",
                                GeneralResources.ThreeDay,
                                "ICS$SHOW_THREEDAY_BUTTON",
                                true,
                                true,
                                "3d")
                        },
                        {
                            Period.FiveDay, new PeriodData(
                                Period.FiveDay,
                                "-4D",
                                GeneralResources.FiveDay,
                                "ICS$SHOW_FIVEDAY_BUTTON",
                                true,
                                true,
                                "5d")
                        },
                        {
                            Period.TenDay, new PeriodData(
                                Period.TenDay,
                                "-9D",
                                GeneralResources.TenDay,
                                "ICS$SHOW_TENDAY_BUTTON",
                                true,
                                true,
                                "10d")
                        },
                        {
                            Period.FifteenDay, new PeriodData(
                                Period.FifteenDay,
                                "-14D",
                                GeneralResources.FifteenDay,
                                "ICS$SHOW_FIFTEENDAY_BUTTON",
                                true,
                                true,
                                "15d")
                        },
                        {
                            Period.TwentyDay, new PeriodData(
                                Period.TwentyDay,
                                "-19D",
                                GeneralResources.TwentyDay,
                                "ICS$SHOW_TWENTYDAY_BUTTON",
                                true,
                                true,
                                "20d")
                        },
                        {
                            Period.Mtd, new PeriodData(
                                Period.Mtd,
                                "0CM",
                                GeneralResources.MonthToDate,
                                "ICS$SHOW_MTD_BUTTON",
                                false,
                                false,
                                "mtd")
                        },
                        {
                            Period.OneMonth, new PeriodData(
                                Period.OneMonth,
                                "-1/0/0",
                                GeneralResources.OneMonth,
                                "ICS$SHOW_ONEMONTH_BUTTON",
                                false,
                                false,
                                "1m")
                        },
                        {
                            Period.Qtd, new PeriodData(
                                Period.Qtd,
                                "0CQ",
                                GeneralResources.QuarterToDate,
                                "ICS$SHOW_QTD_BUTTON",
                                false,
                                false,
                                "qtd")
                        },
                        {
                            Period.ThreeMonth, new PeriodData(
                                Period.ThreeMonth,
                                "-3/0/0",
                                GeneralResources.ThreeMonth,
                                "ICS$SHOW_THREEMONTH_BUTTON",
                                false,
                                false,
                                "3m")
                        },
                        {
                            Period.FiveMonth, new PeriodData(
                                Period.FiveMonth,
                                "-5/0/0",
                                GeneralResources.FiveMonth,
                                "ICS$SHOW_FIVEMONTH_BUTTON",
                                false,
                                false,
                                "5m")
                        },
                        {
                            Period.SixMonth, new PeriodData(
                                Period.SixMonth,
                                "-6/0/0",
                                GeneralResources.SixMonth,
                                "ICS$SHOW_SIXMONTH_BUTTON",
                                false,
                                true,
                                "6m")
                        },
                        {
                            Period.Ytd, new PeriodData(
                                Period.Ytd,
                                "0CY",
                                GeneralResources.YearToDate,
                                "ICS$SHOW_YTD_BUTTON",
                                false,
                                true,
                                "ytd")
                        },
                        {
                            Period.OneYear, new PeriodData(
                                Period.OneYear,
                                "0/0/-1",
                                GeneralResources.OneYear,
                                "ICS$SHOW_ONEYEAR_BUTTON",
                                false,
                                true,
                                "1y")
                        },
                        {
                            Period.TwoYear, new PeriodData(
                                Period.TwoYear,
                                "0/0/-2",
                                GeneralResources.TwoYear,
                                "ICS$SHOW_TWOYEAR_BUTTON",
                                false,
                                true,
                                "2y")
                        },
                        {
                            Period.ThreeYear, new PeriodData(
                                Period.ThreeYear,
                                "0/0/-3",
                                GeneralResources.ThreeYear,
                                "ICS$SHOW_THREEYEAR_BUTTON",
                                false,
                                false,
                                "3y")
                        },
                        {
                            Period.FourYear, new PeriodData(
                                Period.FourYear,
                                "0/0/-4",
                                GeneralResources.FourYear,
                                "ICS$SHOW_FOURYEAR_BUTTON",
                                false,
                                false,
                                "4y")
                        },
                        {
                            Period.FiveYear, new PeriodData(
                                Period.FiveYear,
                                "0/0/-5",
                                GeneralResources.FiveYear,
                                "ICS$SHOW_FIVEYEAR_BUTTON",
                                false,
                                true,
                                "5y")
                        },
                        {
                            Period.TenYear, new PeriodData(
                                Period.TenYear,
                                "0/0/-10",
                                GeneralResources.TenYear,
                                "ICS$SHOW_TENYEAR_BUTTON",
                                false,
                                true,
                                "10y")
                        },
                        {
                            Period.FifteenYear, new PeriodData(
                                Period.FifteenYear,
                                "0/0/-15",
                                GeneralResources.FifteenYear,
                                "ICS$SHOW_FIFTEENYEAR_BUTTON",
                                false,
                                false,
                                "15y")
                        },
                        {
                            Period.TwentyYear, new PeriodData(
                                Period.TwentyYear,
                                "0/0/-20",
                                GeneralResources.TwentyYear,
                                "ICS$SHOW_TWENTYYEAR_BUTTON",
                                false,
                                true,
                                "20y")
                        },
                        {
                            Period.ThirtyYear, new PeriodData(
                                Period.ThirtyYear,
                                "0/0/-30",
                                GeneralResources.ThirtyYear,
                                "ICS$SHOW_THIRTYYEAR_BUTTON",
                                false,
                                true,
                                "30y")
                        },
                        {
                            Period.Custom, new PeriodData(
                                Period.Custom,
                                null,
                                GeneralResources.Custom,
                                "ICS$SHOW_CUSTOM_BUTTON",
                                null,
                                true,
                                "Custom")
                        },
                    });

        /// <summary>
        /// Keeps only the entries whose StartDate is not null and keys them by StartDate with the
        /// default case-sensitive string comparer. ToDictionary throws on a duplicate key, so every
        /// non-null StartDate in the period table must be unique.
        /// </summary>
        private static readonly System.Lazy<Dictionary<string, PeriodData>> StartDateToPeriod =
            new System.Lazy<Dictionary<string, PeriodData>>(() =>
                PeriodDataDictionary.Values.Where(v => v.StartDate != null)
                    .ToDictionary(v => v.StartDate));

        #region Stylesheets as strings

        /// <summary>
        /// Cache fields for the two styleset texts. A null value means the file has not been read
        /// yet.
        /// </summary>
        private static string _defaultCarbonStyleset = null;
        private static string _defaultBlackWhiteStyleset = null;

        /// <summary>
        /// Reads ic_carbon.xmlss on the first get and returns the stored text after that.
        /// </summary>
        public static string
            DefaultCarbonStyleset
        {
            get
            {
                // Only a null field triggers a read. If ConfigFileReader.ReadFile returns null,
                // the field stays null and the next get reads the file again.
                if (_defaultCarbonStyleset == null)
                {
                    _defaultCarbonStyleset = ConfigFileReader.ReadFile("ic_carbon.xmlss");
                }

                return _defaultCarbonStyleset;
            }
        }

        /// <summary>
        /// Same read-once pattern as DefaultCarbonStyleset, using IC_BW.xmlss.
        /// </summary>
        public static string
            DefaultBlackWhiteStyleset
        {
            get
            {
                if (_defaultBlackWhiteStyleset == null)
                {
                    // If the read returns null, the field stays unset and the next get repeats the
                    // read.
                    _defaultBlackWhiteStyleset = ConfigFileReader.ReadFile("IC_BW.xmlss");
                }

                return _defaultBlackWhiteStyleset;
            }
        }

        #endregion Stylesheets as strings

        #region  Miscellaneous Static Functions

        /// <summary>
        /// Returns the quoted TCL database string
        /// </summary>
        /// <param name="dbase">The database number in <see cref="Databases" /></param>
        /// <returns>The quoted TCL database string</returns>
        public static string
            GetDatabaseCode(
                int dbase)
        {
            // The returned text includes its own double-quote characters, so callers insert it as
            // is. Several numbers share one code, and any number without a case, including
            // negative ones, falls through to the default.
            switch (dbase)
            {
                // 1, 16 and the default case all return the same code. GetDatabaseCode(16) and
                // GetDatabaseCode(-5) give the same result.
                case 1:
                case 16:
                    return "\"IDCX\"";

                case 0:
                    return "\"CSTAT\"";

                case 12:
                    return "\"RUS\"";

                case 11:
                    return "\"WS\"";

                case 13:
                    return "\"MSCI\"";

                case 72:
                    return "\"MSUS\"";

                case 91:
                    return "\"MSRT\"";

                case 22:
                    return "\"IFC\"";

                case 36:
                    return "\"SBE\"";

                case 25:
                    return "\"DJGI\"";

                case 35:
                    return "\"FTSE\"";

                case 34:
                    return "\"FTET\"";

                case 40:
                    return "\"FTAW\"";

                case 33:
                    return "\"FTSP\"";

                case 83:
                    return "\"FTXH\"";

                case 82:
                    return "\"FTJN\"";

                case 77:
                    return "\"FT4G\"";

                case 90:
                    return "\"FTEN\"";

                // Two numbers map to one code: 74 and 75 both return the same quoted string.
                case 74:
                case 75:
                    return "\"FTG\"";

                case 98:
                    return "\"FTNT\"";

                case 27:
                    return "\"HSBC\"";

                case 68:
                    return "\"HSB\"";

                case 58:
                    return "\"AGG\"";

                case 44:
                    return "\"LPR\"";

                case 20:
                    return "\"LBFI\"";

                case 37:
                    return "\"SBFI\"";

                case 60:
                    return "\"ASX\"";

                case 10:
                    return "\"SP\"";

                case 46:
                    return "\"STOXX\"";

                case 17:
                    return "\"TX\"";

                case 73:
                    return "\"TSE\"";

                case 43:
                    return "\"JPM\"";

                // 6 and 32 share one code.
                case 6:
                case 32:
                    return "\"SIX\"";

                case 80:
                    return "\"RG\"";

                case 100:
                    return "\"RNI\"";

                // Local market indices: we assume the data is in the index database
                case 48:
                // Sixteen numbers, from 48 through 118, all return the same quoted code. Adding
                // another such number only needs another case label in this group.
                case 59:
                case 69:
                case 70:
                case 85:
                case 93:
                case 99:
                case 101:
                case 106:
                case 108:
                case 109:
                case 112:
                case 113:
                case 114:
                case 115:
                case 118:
                    return "\"INDEX\"";

                // Every number not listed above lands here and gets the same code as 1 and 16, so
                // an unknown number never throws.
                default:
                    return "\"IDCX\"";
            }
        }

        #endregion  Miscellaneous Static Functions

        #region Default values for storyboard series properties

        /// <summary>
        /// Default values keyed by property display name. Each value is text, including the decimal
        /// "2.00".
        /// </summary>
        public static IDictionary<string, string>
            SeriesPropertyDefaultValueMap => _seriesPropertyDefaultValueMap.Value;

        /// <summary>
        /// Built on first use of SeriesPropertyDefaultValueMap through the lazy wrapper. The
        /// collection initializer calls Add, so a repeated name would throw when the map is built.
        /// </summary>
        private static Lazy<IDictionary<string, string>>
            _seriesPropertyDefaultValueMap =
                new Lazy<IDictionary<string, string>>(
                    () =>
                        new Dictionary<string, string>
                        {
                            {"Moving Average 1", "50"},
                            {"Moving Average 2", "100"},
                            {"Moving Average 3", "200"},
                            {"Money Flow", "50"},
                            {"Volume Moving Average", "30"},
                            {"Price ROC", "12"},
                            {"Relative Strength Index", "14"},
                            {"Williams", "14"},
                            {"Bollinger Periods", "20"},
                            {"Bollinger STDs", "2.00"},
                            {"MACD Shorter EMA", "12"},
                            {"MACD Longer EMA", "26"},
                            {"MACD Signal", "9"},
                            {"Stochastic Oscillator K Periods", "5"},
                            {"Stochastic Oscillator K Slowing Periods", "3"},
                            {"Stochastic Oscillator D Periods", "3"},
                            {"ADX Smoothing", "14"},
                            {"Exponential Moving Average 1", "50"},
                            {"Exponential Moving Average 2", "100"},
                            {"Exponential Moving Average 3", "200"},
                        }
                );

        #endregion Default values for storyboard series properties

        /// <summary>
        /// Splits an attribute string through FdsChartUtilities.GenerateAttributePair and returns
        /// the two parts through out parameters. Callers that need to catch a bad string must
        /// handle ArgumentException.
        /// </summary>
        public static void SplitAttribute(string attr, out string key, out string value)
        {
            // All parsing rules come from the utility method. This method only checks its result.
            KeyValuePair<string, string> splitResult = FdsChartUtilities.GenerateAttributePair(attr);

            // A null or empty key counts as a malformed string, and the method throws before
            // either out parameter is assigned.
            if (string.IsNullOrEmpty(splitResult.Key))
            {
                throw new System.ArgumentException("Attribute string passed in was incorrectly formatted.");
            }

            // An empty value is allowed. Only the key is checked.
            key = splitResult.Key;
            value = splitResult.Value;
        }

        /// <summary>
        /// Prefix test: "P", one or more digits, "_S", one or more digits, then "_". "P1_S23_Color"
        /// matches, while "P1_S_Color" and "xP1_S2_" do not. Matching is case-sensitive, and
        /// Regex.IsMatch throws on a null input.
        /// </summary>
        public static bool MatchesSeriesPropertyPattern(string values)
        {
            return Regex.IsMatch(values, @"^P[0-9]+_S[0-9]+_");
        }

        /// <summary>
        /// Adds "C", digits and "_" after the series prefix. Every string that matches this
        /// pattern, such as "P1_S2_C3_Name", also matches MatchesSeriesPropertyPattern, so test
        /// this one first when telling the two apart.
        /// </summary>
        public static bool MatchesCompDataMapPattern(string values)
        {
            return Regex.IsMatch(values, @"^P[0-9]+_S[0-9]+_C[0-9]+_");
        }
    }
}
