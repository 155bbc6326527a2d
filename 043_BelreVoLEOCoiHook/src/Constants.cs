/*
 * Central constants shared across the add-in. They cover option enums, worksheet function names,
 * the error-code values and their ErrorWrapper instances, cache markers and sheet names, setting
 * keys, refresh action IDs keyed by scope, log messages and event names. Some members are built
 * from others: AllFdsFormulas, FindAllEqualsFds and BelrevoSheetNames reuse the const name fields,
 * so changing one of those names changes every list that uses it. Const fields can be used in
 * these static initializers whatever their order in the class, because their values are fixed at
 * compile time.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.Platform.Xml;
using BelreVo.Utilities.Office.Excel;
using BelreVo.LEO.CoiHook.Properties;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// Defines static constants.
    /// </summary>
    internal static class Constants
    {
        #region Enumerations
        /// <summary>
        /// Concept for options when de-/reactivating.
        /// </summary>
        public enum ActivationOptions
        {
            /// <summary>
            /// Don't alter.
            /// </summary>
            None,

            /// <summary>
            /// Keep what they are.
            /// </summary>
            Keep,

            /// <summary>
            /// Restore their setting upon reactivation.
            /// </summary>
            Restore
        }
        /// <summary>
        /// Concept for how %=FDS% functions may run when refreshing.
        /// </summary>
        public enum UdfMode
        {
            /// <summary>
            /// Direct calls to %FQL%, via %FENDEMEX%.
            /// </summary>
            Standard,

            /// <summary>
            /// Calls to %FENDEMEX%, which uses the request queue for refreshes.
            /// </summary>
            Queue,

            /// <summary>
            /// Calls to %FENDEMEX%, which queues at the point of an out-of-cache
            /// request.
            /// </summary>
            Refresh
        }

        /// <summary>
        /// Concept for the refresh scope.
        /// </summary>
        public enum RefreshScope
        {
            /// <summary>
            /// Refreshes the entire workbook.
            /// </summary>
            Workbook,

            /// <summary>
            /// Refreshes the appropriate worksheets.
            /// </summary>
            Worksheet,

            /// <summary>
            /// Refreshes only the selection.
            /// </summary>
            Selection
        }

        /// <summary>
        /// AutoResize modes.
        /// </summary>
        public enum AutoResizeSetting : short
        {
            /// <summary>
            /// AutoResize is off
            /// </summary>
            [LocalizedDescription("AutoResizeNone")]
            AutoResizeNone = 0,
            /// <summary>
            /// Always resize formulas
            /// </summary>
            [LocalizedDescription("AutoResizeYes")]
            AutoResizeYes,
            /// <summary>
            /// Never resize formulas
            /// </summary>
            [LocalizedDescription("AutoResizeNo")]
            AutoResizeNo
        }

        /// <summary>
        /// Search Orders for FDS
        /// </summary>
        public enum SearchOrderSetting:short
        {
            /// <summary>
            /// Search by columns
            /// </summary>
            Columns,
            /// <summary>
            /// Search by rows
            /// </summary>
            Rows,
            /// <summary>
            /// Always search by columns
            /// </summary>
            AlwaysColumns,
            /// <summary>
            /// Always search by rows
            /// </summary>
            AlwaysRows
        }

        /// <summary>
        /// Filter Saver Modes.
        /// </summary>
        public enum FilterSaverSetting : short
        {
            /// <summary>
            /// Filter Saver is off
            /// </summary>
            [LocalizedDescription("FilterSaverNone")]
            None,
            /// <summary>
            /// Save and Restore BelreVo Filters
            /// </summary>
            [LocalizedDescription("FilterSaverYes")]
            On,
            /// <summary>
            /// Never save and restore BelreVo Filters
            /// </summary>
            [LocalizedDescription("FilterSaverNo")]
            Off
        }
        #endregion
        #region System Calls
        /// <summary>
        /// Search order applied when none has been chosen, namely the first member of
        /// SearchOrderSetting.
        /// </summary>
        public const SearchOrderSetting DefaultSearchOrder = SearchOrderSetting.Columns;
        /// <summary>
        /// Names checked as a fixed set of four strings; entries must match exactly as written
        /// here.
        /// </summary>
        public static string[] AuditLinkNames = new[] { "__FDSAUDITLINK__", "__FDS_USED_FOR_REUSING_RANGE_IDS_RECYCLE", "__FDS_UNIQUE_RANGE_ID_GENERATOR_COUNTER", "!_cydadex." };
        /// <summary>
        /// Lower-case keyword list kept as a plain array, so any lookup against it is an exact
        /// string comparison unless the caller says otherwise.
        /// </summary>
        public static string[] BelreVoKeywords = new[] { "ticker", "identifier", "sedol", "cusip" };
        /// <summary>
        /// Every worksheet function name treated as belonging to the add-in, built from the shared
        /// constants for FDS, FDSR and CYDADEX so those names stay in step.
        /// </summary>
        public static string[] AllFdsFormulas = new[] { FdsFormula, "FDSN", "FDSZ", "FDSB", "FDSC", TransposeFormula, "FDSRN", "FDSRZ", "FDSRB", "FDSRC", "FDSTHIS", "NUMSONLY", "FSUM", "FAVG", "FMEDIAN", "FCOUNT", "FUP", "FDOWN", "FZERO", "FMIN", "FMAX", "FSTD", "FPERCENTILE", "FPTILE", "FWAVG", "FWSUM", "FHAVG", "FHWAVG", "FSTDS", "FWSTD", "FWSTDS", "FWPERCENTILE", "FWMEDIAN", "FISERROR", "FSUMIF", "FRANK", "FDSFQL", "FDSOFFSET", CydaDexFormula };
        #endregion

        // Hard-coded numbers are error codes for C++ %=FDS% function returns
        public const int ErrvalNum = -2147007995;
        /// <summary>
        /// These int codes feed the ErrorWrapper instances below, so the code and its wrapper stay
        /// in step.
        /// </summary>
        public const int ErrvalCalc = -2147007993;
        public const int ErrvalValue = -2147007998;
        public const int ErrvalNa = -2147007994;
        /// <summary>
        /// ErrorWrapper marshals its int as a COM error value rather than as a number. These four
        /// instances are shared, and FQLResult.SetData recognises ErrNum and ErrValue only by
        /// reference to these exact objects.
        /// </summary>
        public static readonly ErrorWrapper ErrNum = new ErrorWrapper(ErrvalNum);
        public static readonly ErrorWrapper ErrCalc = new ErrorWrapper(ErrvalCalc);
        public static readonly ErrorWrapper ErrValue = new ErrorWrapper(ErrvalValue);
        public static readonly ErrorWrapper ErrNa = new ErrorWrapper(ErrvalNa);

        /// <summary>
        /// A value of -1, so it cannot collide with any zero-based index or count.
        /// </summary>
        public const int NoCacheExists = -1;

        public const int WaitForTimeout = 0;
        /// <summary>
        /// The unit of this timeout is not stated here; check how the caller uses it before
        /// changing the number.
        /// </summary>
        public const int FqlHealthCheckTimeout = 30;
        /// <summary>
        /// A one-based index, in the same way Excel's collections are indexed.
        /// </summary>
        public const int CacheSheetIndex = 1;
        public const int MaximumPasses = 20;
        public const int MaxIdentifierLength = 10;

        public const string Calc = "#Calc";
        /// <summary>
        /// Marker written into the XML cache in place of ErrNum and turned back into ErrNum when a
        /// 1x1 result is read. Changing it leaves older caches returning the plain string instead.
        /// </summary>
        public const string Num = "#NUM";
        /// <summary>
        /// Marker for ErrValue, paired with Num in FQLResult's SetData and GetData.
        /// </summary>
        public const string Value = "#Value";
        public const string NA = "@NA";
        /// <summary>
        /// Also the prefix the search parameters below look for, so other names starting with FDS
        /// need excluding explicitly.
        /// </summary>
        public const string FdsFormula = "FDS";
        public const string LiveFormula = "FDSLIVE";
        public const string FdsliveRtdServerProgId = "FDSLIVE.RtdServer";
        public const string TransposeFormula = "FDSR";
        /// <summary>
        /// Starts with FDS as well, which is why it appears in the exclusion list of
        /// FindAllEqualsFds.
        /// </summary>
        public const string CydaDexFormula = "CYDADEX";
        public const string FdsReportFormula = "FDSREPORT";
        public const string HarmonizedRefreshTag = "IS_HARMONIZED_REFRESH";
        public const string ActionCodeOk = "OK";
        public const string FQLSignal = "|||=FDS SIGNAL|";
        public const string MessageBoxCaption = "BelreVo";
        public const string AuditErrorTitle = "DontRemoveTheErrorMessage";
        public const string FDSInputTitle = "BelreVo Formula";
        //Style-related hard-coded constants
        public const string HyperlinkStyleName = "Hyperlink";
        public const string HyperlinkFlag = "creator=belrevo";
        public const string AuditLinkFlag = "display_string=audit";

        /// <summary>
        /// Font settings for hyperlinks.
        /// </summary>
        public static class HyperlinkFontStyle
        {
            public const string Name = "Arial";
            public const int ColorIndex = 5;
            public const int Size = 10;
            public const string FontStyle = "Regular";
            public const bool Strikethrough = false;
            public const bool Superscript = false;
            public const bool Subscript = false;
            public const bool OutlineFont = false;
            public const bool Shadow = false;
            public const int Underline = 2;
        }

        /// <summary>
        /// Hidden sheet that holds the legacy cache; the names in BelrevoSheetNames are excluded
        /// from user-facing sheet handling.
        /// </summary>
        public const string CacheSheetName = "__FDSCACHE__";
        /// <summary>
        /// The cache data starts at A1, and the cache warning text sits next to it in B1.
        /// </summary>
        public const string ArbitraryCell = "A1";
        public const string CacheDataStartRange = "A1";
        public const string CacheWarningRange = "B1";

        public const string AutoResizePropertyName = "BelreVoAutoResize";
        public const string SearchOrderPropertyName = "=fdsSearchOrder";
        public const string FilterSaverPropertyName = "=fdsFilterSaver";
        public const string FqlHealthCheckRequest = "1";
        public const string NoReference = "N/A";
        public const string ScientificFormat = "0.00E+00";
        /// <summary>
        /// Used as a number format.
        /// </summary>
        public const string GeneralFormat = "";
        /// <summary>
        /// Single-character separator.
        /// </summary>
        public const string FqlSeparator = "^";
        public const string ErrorDataFileName = "FALSE";
        /// <summary>
        /// Same text as the Workbook entry of CydaDexRefreshes, so the two must be changed
        /// together.
        /// </summary>
        public static readonly string ActionIDForRefreshCydaDex = "LEO.RefreshAllCydaDexs";
        public static readonly string ActionIDForRefreshFdsReport = "LEO.RefreshAllFDSReports";
        public const string ActiveFieldRestoreSheetName = "__APW_ACTIVE_FIELD_RESTORE__";

        // Settings
        public const string ProductValidity = "ATLAS_PRODUCT_VALIDITY";
        /// <summary>
        /// Setting key names. The stored text is the string value, which for some entries differs
        /// from the field name, such as "WriteCacheV2" below.
        /// </summary>
        public const string OfficeSettings = "ATLAS_OFFICE_SETTINGS";
        public const string ResizeSetting = "FDSResizeArrays";
        public const string ResizeUserSetting = "FDSResizeArrays_UserPref";
        public const string OverwriteSetting = "FDSOverwriteProtection";
        public const string OverwriteUserSetting = "FDSOverwriteProtection_UserPref";
        public const string XlLinkKeypath = "Excel Link";
        public const string OfficeIntegrationPath = "OfficeIntegration";
        public const string AutoCalcSetting = "AutoRecalc";
        public const string AutoSaveSetting = "AutoSave";
        public const string VolatileCodeCheckSetting = "VolatileCodeCheck";
        public const string DeactivationTooltipsSetting = "DeactivationTooltips";
        public const string FqlHealthCheckSetting = "DeactivateIsFQLAliveCheck";
        /// <summary>
        /// The field name says XML, but the key text is "WriteCacheV2".
        /// </summary>
        public const string WriteCacheToXMLSetting = "WriteCacheV2";
        public const string EqualsFdsEnableXmlCache = "EqualsFdsEnableXmlCache";
        public const string EnableXmlCacheDiagnosticLogging = "EnableXmlCacheDiagnosticLogging";
        public const string CacheOnQueue = "CacheOnQueue";
        public const string NowHandlingError = "NowHandlingError";
        public const string DisableImplicitIntersectionOperatorRemoval = "DisableImplicitIntersectionOperatorRemoval";
        public const string UseLegacyFqlStateCheck = "UseLegacyFqlStateCheck";
        public const string UseDirtyRangeCalculate = "UseDirtyRangeCalculate";
        public const string DisableCydaDexInHarmonize = "DisableCydaDexInHarmonize";
        public const string DisableEqualsFdsInHarmonize = "DisableEqualsFdsInHarmonize";
        public const string DisableActiveGraphInHarmonize = "DisableActiveGraphInHarmonize";
        public const string DisableQuickReportInHarmonize = "DisableQuickReportInHarmonize";
        public const string DisableTLUsageInHarmonize = "DisableTLUsageInHarmonize";
        public const string DisableActiveFieldsInHarmonize = "DisableActiveFieldsInHarmonize";
        public const string UnapplyCydaDexRefreshFilters = "UnapplyCydaDexRefreshFilters";

        /// <summary>
        /// Maps each refresh scope to an action ID. A scope missing from a map has no action, so
        /// lookups should test for the key.
        /// </summary>
        public static readonly Dictionary<RefreshScope, string> EqualsFdsRefreshes = new Dictionary<RefreshScope, string>
        {
            {RefreshScope.Workbook, "LEO.RecalcAll"},
            {RefreshScope.Worksheet, "LEO.RecalcWorksheet"},
            {RefreshScope.Selection, "LEO.RecalcSelected"},
        };

        public static readonly Dictionary<RefreshScope, string> CydaDexRefreshes = new Dictionary<RefreshScope, string>
        {
            {RefreshScope.Workbook, "LEO.RefreshAllCydaDexs"},
            {RefreshScope.Worksheet, "LEO.RefreshCydaDexsInWorksheet"},
            {RefreshScope.Selection, "LEO.RefreshCydaDexsInSelection"},
        };

        public static readonly Dictionary<RefreshScope, string> ActiveFieldRefreshes = new Dictionary<RefreshScope, string>
        {
            {RefreshScope.Workbook, "APW.UpdateAllDataFields"},
            {RefreshScope.Worksheet, "APW.UpdateWorksheetDataFields"},
            {RefreshScope.Selection, "APW.UpdateSelectedDataFields"},
        };

        public static readonly Dictionary<RefreshScope, string> ActiveGraphRefreshes = new Dictionary<RefreshScope, string>
        {
            {RefreshScope.Workbook, "Graph.UpdateAllAGs"},
            {RefreshScope.Worksheet, "Graph.UpdateWorksheetAGs"},
            {RefreshScope.Selection, "Graph.APWUpdateAG"},
        };

        /// <summary>
        /// Has no Selection entry, so reading this map with the indexer for RefreshScope.Selection
        /// throws KeyNotFoundException. Use TryGetValue or ContainsKey instead.
        /// </summary>
        public static readonly Dictionary<RefreshScope, string> QuickReportRefreshes = new Dictionary<RefreshScope, string>
        {
            {RefreshScope.Workbook, "XLLayer.EC.Fctupdateauto"},
            {RefreshScope.Worksheet, "XLLayer.EC.Fctupdatesheetauto"},
        };

        /// <summary>
        /// Built once from the FDS name alone, with no exclusion list.
        /// </summary>
        public static readonly ExcelApplication.FormulaFindParams FindAllFds = new ExcelApplication.FormulaFindParams(FdsFormula);
        /// <summary>
        /// Searches for FDS formulas while excluding CYDADEX, FDSREPORT and FDSLIVE, which also
        /// begin with FDS.
        /// </summary>
        public static readonly ExcelApplication.FormulaFindParams FindAllEqualsFds = new ExcelApplication.FormulaFindParams(FdsFormula, new List<string> { CydaDexFormula, FdsReportFormula, LiveFormula });
        /// <summary>
        /// HashSet&lt;string&gt; with the default comparer, so sheet-name matches are exact and
        /// case-sensitive.
        /// </summary>
        public static readonly HashSet<string> BelrevoSheetNames = new HashSet<string> { CacheSheetName, ActiveFieldRestoreSheetName };

        // Log message constants
        public const string CacheWarning = "This sheet contains BelreVo XML data for use with this workbook's =FDS codes.  Modifying the worksheet's contents may damage the workbook's =FDS functionality.";
        /// <summary>
        /// Short log texts, grouped by whether they concern reading, writing, adding or removing
        /// the cache.
        /// </summary>
        public const string ReadCacheErr = "Unable to read cache";
        public const string ReadCacheSheetErr = "Unable to read cache sheet";
        public const string ReadXmlCacheErr = "Unable to read XML cache";
        public const string WriteCacheErr = "Unable to write cache";
        public const string WriteCacheSheetErr = "Unable to write cache sheet";
        public const string AddCacheErr = "Unable to add a cache sheet";
        public const string RemoveCacheErr = "Unable to remove cache";
        public const string RefreshErrMsg = "Unable to refresh =FDS codes";
        public const string RefreshActiveSheetErrMsg = "Unable to refresh active sheet";
        public const string RefreshSheetsErrMsg = "Unable to refresh selected worksheets";
        public const string DependentCalcErrMsg = "Unable to refresh dependent ranges, attempting to refresh entire =FDS range instead";
        public const string UdfErrMsg = "Unable to return value for =FDS function";
        public const string CydaDexErrMsg = "Unable to return value for =CYDADEX function";
        public const string AuditCleaningErrMsg = "Unable to clean previous BelreVo audit data";
        public const string VolatileCheckErrMsg = "Unable to process volatile code checking command";
        public const string HardCodeErrMsg = "A problem occurred hard-coding the values.";
        public const string DeactivationErrMsg = "Unable to deactivate =FDS codes in the active workbook";
        public const string ReactivationErrMsg = "Unable to reactivate =FDS codes in the active workbook";
        public const string WrkBkProtectedErrMsg = "Unable to create cache sheet due to workbook protection";
        /// <summary>
        /// Contains a {0} placeholder, so it must go through string.Format with the name of the
        /// operation.
        /// </summary>
        public const string EditModeErrMsg = "Cannot perform {0} because workbook is in edit mode";
        public const string ResizingErrorMsg = "Formula is being modified incorrectly while resizing";
        /// <summary>
        /// The #shadowcache and #xmlCache prefixes on this and the next message are part of the
        /// text.
        /// </summary>
        public const string ShadowLoggingErrMsg = "#shadowcache Error logging cache metrics for the XML cache and cache sheet";
        public const string xmlCacheErrMsg = "#xmlCache XML cache write failed";
        public const string CacheLoggingErrMsg = "Error logging cache metrics for XML cache and cache sheet";

        // Progress and cache format
        public const byte MaxProgress = 100;
        /// <summary>
        /// XML namespace name for the cache format, given as a URN rather than a web address.
        /// </summary>
        public const string cacheNamespace = "urn:fdsformulacache";
        /// <summary>
        /// The sequence that ends an XML CDATA section; it is swapped for the replacement token so
        /// that data can sit inside a CDATA block.
        /// </summary>
        public const string cdataTerminator = "]]>";
        public const string cdataReplacement = "--CDATA-TERM--";
        /// <summary>
        /// The int version for the XML-part cache, kept separate from the double
        /// sheetCacheDataVersion that CacheSheetXMLSchema.Version defaults to.
        /// </summary>
        public const int xmlPartCacheDataVersion = 2;
        public const double sheetCacheDataVersion = 2d;

        //File Settings
        public const string ApplicationName = "Microsoft Excel";
        public const string ComponentName = "LEOCoiHook.CoiHandler";
        /// <summary>
        /// Passed by FendemexHolder.RenewReference when renewing the API reference.
        /// </summary>
        public const string ProductName = "LEO";
        public const string LegacyProductName = "ExcelLink";
        public const string HarmonyProductName = "HarmonizedRefresh";
        public const string ApwAgProductName = "APWAgRefresh";
        public const string ApwAfProductName = "APWAfRefresh";
        public const string ActiveFieldsProductName = "APW";
        public const string ActiveGraphProductName = "Graph";
        public const string QuickReportProductName = "XLLayer.EC";

        // Eventing
        public const string TimingLogEventName = "CoiMetric";
        public const string CacheMetricLogEventName = "Leo.CacheMetric";
        public const string CacheCompareLogEventName = "Leo.CacheCompare";
        public const string TemplateLibraryRefreshUsage = "TemplateLibrary.RefreshUsage";
        public const string ActiveFieldsStaleNotification = "APW.NotifyStaleDataFields";
        public const string LeoEventName = "leo";
        /// <summary>
        /// A verbatim string with no escapes, so it equals the plain literal.
        /// </summary>
        public const string LogEachFdslive= @"LogEachFdslive";
    }
}
