/*
 * Holds the fixed names, cell addresses, status and prompt texts, usage keys, and
 * label/description tables for the Troubleshooting sidebar, all as static or const members with no
 * instance state. The four tables AllIterators, AllActions, AllStatistics and AllOptimizations are
 * two-column arrays. Their first-column labels equal, character for character, the const values in
 * the nested IteratorId, ActionsId, StatisticsId and OptimizerId classes, so a label edited in one
 * place must be edited in the other. Some strings are built from others here: AuditLinkNames
 * reuses AuditLinksNameIdentifier, and the last AllActions description quotes
 * ActiveFieldRestoreSheetName.
 */
namespace BelreVo.TaskPane.Panes.Troubleshooting
{
    /// <summary>
    ///   A class to hold all constants used in our Troubleshooting Sidebar
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// Reused as the first element of AuditLinkNames, so changing the value here changes that
        /// array too.
        /// </summary>
        public const string AuditLinksNameIdentifier = "__FDSAUDITLINK__";
        public const string AuditErrorTitle = "DontRemoveTheErrorMessage";
        public const string CacheSheetName = "__FDSCACHE__";
        /// <summary>
        /// A1-style cell address: column B, row 1.
        /// </summary>
        public const string CacheSheetTypeCell = "B1";
        /// <summary>
        /// "FDS" is a prefix of FdsLiveFormula ("FDSLIVE") and of many AllFdsFormulas entries, so a
        /// starts-with test for this value also matches "FDSLIVE(" and "FDSOFFSET(" text.
        /// </summary>
        public const string FdsFormula = "FDS";
        public const string FdsLiveFormula = "FDSLIVE";
        public const string MessageBoxCaption = "BelreVo";
        public const string WorkbookCleanupStatusMsg = "Workbook cleanup: Clearing out legacy audit info from cells and deleting audit names...";
        public const string SearchErrorNamesStatusMsg = "Searching for named ranges with errors...";
        public const string DeleteErrorNamesStatusMsg = "Deleting named ranges with errors...";
        public const string SearchThirdPartyNamesStatusMsg = "Searching for named ranges added by Third-party addins...";
        /// <summary>
        /// Quoted inside the last AllActions description, so renaming it here also updates that
        /// help text.
        /// </summary>
        public const string ActiveFieldRestoreSheetName = "__APW_ACTIVE_FIELD_RESTORE__";
        public const string CorruptedNameRange = "_xlfn.IFERROR";
        /// <summary>
        /// Each usage key is a dotted string whose prefix (HelpTabStatistics, HelpTabActions,
        /// HelpTabEventTimer or HelpTabOptimization) groups it; all keys here are distinct. The
        /// counts line up with the tables: 13 statistics keys, 13 action keys, 7 event-timer keys
        /// and 1 optimization key, against 13, 13, 7 and 1 table rows.
        /// </summary>
        public const string StatisticsUsageCacheType = "HelpTabStatistics.CacheType";
        public const string StatisticsUsageAuditNamesCnt = "HelpTabStatistics.AuditNamesCount";
        public const string StatisticsUsageFdsCnt = "HelpTabStatistics.FDSCodesCount";
        public const string StatisticsUsageFDSLIVECnt = "HelpTabStatistics.FDSLIVECodesCount";
        public const string StatisticsUsageNamesCnt = "HelpTabStatistics.NamedRangesCount";
        public const string StatisticsUsageUsedCellCnt = "HelpTabStatistics.UsedCellCount";
        public const string StatisticsUsageWrkbkSize = "HelpTabStatistics.WorkbookSize";
        public const string StatisticsUsageXllVersion = "HelpTabStatistics.XllVersion";
        public const string StatisticsUsageCntCndFmts = "HelpTabStatistics.CountConditionalFormatRules";
        public const string StatisticsUsageCntVolatileCodes = "HelpTabStatistics.CountVolatileCodes";
        public const string StatisticsUsageCntThirdPartyNames = "HelpTabStatistics.CountThirdPartyNames";
        public const string StatisticsUsageCntNamesWithError = "HelpTabStatistics.CountNamesWithError";
        public const string StatisticsUsageGetSearchOrder = "HelpTabStatistics.GetSearchOrder";
        /// <summary>
        /// The action keys use short suffixes such as CopyCacheToClipboard. They do not carry the
        /// "n. " numbering that appears in the ActionsId labels, so renumbering the labels leaves
        /// these keys unchanged.
        /// </summary>
        public const string ActionsUsageCopyCache = "HelpTabActions.CopyCacheToClipboard";
        public const string ActionsUsageDeleteNames = "HelpTabActions.DeleteAllNamedRanges";
        public const string ActionsUsageDeleteCache = "HelpTabActions.DeleteCacheSheet";
        public const string ActionsUsageDltAuditValidnNames = "HelpTabActions.DeleteAuditValidationAndNames";
        public const string ActionsUsageFixCorruptAf = "HelpTabActions.FixCorruptedActiveFields";
        public const string ActionsUsageMakeSheetsVisible = "HelpTabActions.MakeSheetsVisible";
        public const string ActionsUsageVolatileCodeCheck = "HelpTabActions.VolatileCodeCheck";
        public const string ActionsUsageResolveRefErrors = "HelpTabActions.ResolveRefErrors";
        public const string ActionsUsageRemoveCf = "HelpTabActions.RemoveAllConditionalFormatting";
        public const string ActionsUsageDeleteThirdPartyNames = "HelpTabActions.DeleteThirdPartyNames";
        public const string ActionsUsageDeleteNamesWithError = "HelpTabActions.DeleteNamesWithError";
        public const string ActionsUsageSetSearchOrder = "HelpTabActions.SetSearchOrder";
        public const string ActionsUsageShowActiveFieldRestoreSheet = "HelpTabActions.ShowActiveFieldRestoreSheet";
        /// <summary>
        /// Event-timer keys, one for each AllIterators row; the suffixes (RefreshAG, RefreshAF) are
        /// shorter than the row labels.
        /// </summary>
        public const string IteratorUsageWrkShtRefresh = "HelpTabEventTimer.RefreshWorksheet";
        public const string IteratorUsageWrkBkRefresh = "HelpTabEventTimer.RefreshWorkbook";
        public const string IteratorUsageSelRefresh = "HelpTabEventTimer.RefreshSelected";
        public const string IteratorUsageFdsCodeRefresh = "HelpTabEventTimer.RefreshAllFdsCodes";
        public const string IteratorUsageAgFieldsRefresh = "HelpTabEventTimer.RefreshAG";
        public const string IteratorUsageAfFieldsRefresh = "HelpTabEventTimer.RefreshAF";
        public const string IteratorUsageDataDownloading = "HelpTabEventTimer.DataDownloading";
        public const string OptimizerUsgSearchArrCandidates = "HelpTabOptimization.SearchArrayCandidates";
        /// <summary>
        /// Exactly five space characters, not a tab.
        /// </summary>
        public const string Indent = "     ";
        public const string UnitsMb = "MB";
        /// <summary>
        /// Worded as a yes/no question, unlike the status texts above it, which describe work in
        /// progress.
        /// </summary>
        public const string ContinueHelpActionMsg = "Performing this action may take several minutes to complete. We strongly recommend you SAVE YOUR WORK before proceeding. Do you still want to continue?";
        public const string WorkbookCleanupErrMsg = "Failed to clean the workbook. Either the Validation data could not be cleared on some cells or some Audit Names could not be deleted.";
        public const string ResolveRefErrsStatusMsg = "Removing Names conflicting with FDS formulas from the Names Collection...";
        /// <summary>
        /// The embedded \n splits this warning into two lines of text.
        /// </summary>
        public const string ResolveRefErrsProtectedWarning = "Workbook Cleanup - This workbook has protected worksheets that could not be processed to resolve #REF errors.\nTry saving and re-opening the workbook if any #NAME errors exist.";
        public const string RepairFdsFormulasStatusMsg = "Repairing =FDS formulas in the active workbook.";
        public const string NoWbOpenErrMsg = "BelreVo Office features require files to be open in order to function properly. Please open any relevant files and try again.";
        /// <summary>
        /// Update_OnClick in SetSearchOrderControl logs these four texts for ColumnWise, RowWise,
        /// AlwaysColumnWise and AlwaysRowWise, in that order. Vertical pairs with ColumnWise and
        /// horizontal with RowWise.
        /// </summary>
        public const string VerticalSearchDirection = "Vertical (default direction)";
        public const string HorizontalSearchDirection = "Horizontal (recommended for workbooks with horizontal arrays)";
        public const string AlwaysVerticalSearchDirection = "Always Vertical (will not be overwritten by automatic search order detection logic)";
        public const string AlwaysHorizontalSearchDirection = "Always Horizontal (will not be overwritten by automatic search order detection logic)";
        /// <summary>
        /// Both ActiveField prompts are yes/no questions; the corrupted-sheet one offers deletion
        /// followed by the Fix Corrupted ActiveFields action (action 5).
        /// </summary>
        public const string ActiveFieldEmptyMsg = "The ActiveField restore sheet is empty. Would you like to delete it?";
        public const string ActiveFieldCorruptMsg = "It appears the ActiveField restore sheet is corrupted. Would you like to delete it and run Fix Corrupted ActiveFields?";
        public const string ActiveFieldRestoreSheetVisible = "ActiveField restore sheet is now visible.";

        /// <summary>
        /// Three exact names. The array is static rather than const because C# allows const only
        /// for simple values, not arrays, and its first element tracks AuditLinksNameIdentifier.
        /// </summary>
        public static string[] AuditLinkNames = {
            AuditLinksNameIdentifier, "__FDS_USED_FOR_REUSING_RANGE_IDS_RECYCLE", "__FDS_UNIQUE_RANGE_ID_GENERATOR_COUNTER"
        };
        /// <summary>
        /// Holds one entry, a three-character prefix ending in an underscore; more prefixes can be
        /// added as further elements.
        /// </summary>
        public static string[] ThirdPartyAddinNamePrefixes = {
            "IQ_"
        };
        /// <summary>
        /// The casing differs between entries ("binary" lower case, "XML" upper case), so an
        /// ordinal, case-sensitive comparison must use exactly these spellings.
        /// </summary>
        public static string[] CacheSheetTypes = {
            "binary", "XML"
        };
        /// <summary>
        /// Functions without arguments include the closing parenthesis and functions with arguments
        /// stop at the opening one. For example, "=TODAY()+1" contains "TODAY()" and
        /// "=OFFSET(A1,1,0)" contains "OFFSET(". Because "OFFSET(" is also a substring of
        /// "FDSOFFSET(", a plain Contains test with this list also matches FDSOFFSET text.
        /// </summary>
        public static string[] VolatileFormulas = {
            "NOW()", "TODAY()", "OFFSET(", "INDIRECT("
        };

        /// <summary>
        /// Row i holds a label in [i,0] and a description in [i,1]; GetLength(0) is 7. Each label
        /// equals one IteratorId value.
        /// </summary>
        public static string[,] AllIterators =
        {
            {"Refresh Worksheet",         "Refreshes all FDS Codes, ActiveGraphs, and ActiveFields in the active worksheet."},
            {"Refresh Workbook",          "Refreshes all FDS Codes, ActiveGraphs, and ActiveFields in the active workbook."},
            {"Refresh Selection",         "Refreshes all user-selected FDS Codes, ActiveGraphs, and ActiveFields."},
            {"Refresh All =FDS Codes",    "Refreshes all =FDS Codes in the active workbook."},
            {"Refresh All ActiveGraphs",  "Refreshes All ActiveGraphs in the active workbook."},
            {"Refresh All ActiveFields",  "Refreshes All ActiveFields in the active workbook."},
            {"Data Downloading",          "Refreshes all ^= and ^% formulas, and displays the data in a new workbook."}
        };
        /// <summary>
        /// Thirteen rows whose labels carry the "n. " numbering and equal the ActionsId values
        /// exactly, so renumbering an action means editing both places. The last description is
        /// concatenated with ActiveFieldRestoreSheetName, so its quoted sheet name follows that
        /// constant, and its embedded \n characters break it into four lines.
        /// </summary>
        public static string[,] AllActions =
        {
            {"1. Volatile Code Check",                      "Checks for the existence of codes whose value may change even if none of their arguments do (like =TODAY()) in all sheets in the active workbook."},
            {"2. Delete =FDS Audit Validation Objects & Named Ranges",   "Deletes =FDS audit validation objects from every cell then removes =FDS audit named ranges."},
            {"3. Delete =FDS Cache",                        "Deletes locally retained information pulled from FDS Online."},
            {"4. Resolve #REF errors",                      "Resolve #REF errors caused by user-defined names that match FDS formula names."},
            {"5. Fix Corrupted ActiveFields",               "Restores ActiveFields from validation objects. This has the side effect of clearing the clipboard."},
            {"6. Remove All Conditional Formatting",        "Removes all conditional formatting rules from the active workbook"},
            {"7. Delete Third-party Add-in Named Ranges",   "Deletes all named ranges added by Third-party Add-ins"},
            {"8. Delete Named Ranges with Errors",          "Deletes all named ranges with errors"},
            {"9. Delete All Named Ranges",                  "Deletes all named ranges, including ones not related to BelreVo"},
            {"10. Make All Worksheets Visible",             "Changes the visibility of all worksheets to visible."},
            {"11. Copy Cache to Clipboard",                 "Copies XML or sheet cache to clipboard. Does not copy sheet cache beyond the first column."},
            {"12. Set direction of =FDS search order",      "Sets direction in which =FDS codes are searched for in the workbook"},
            {"13. Show ActiveField Restore Sheet",           "Unhides the ActiveField restore sheet if it exists in the file. The restore sheet is\nsimilar " +
                                                            "in concept to a cache. If there are refreshed ActiveFields in the file, the\nrestore sheet contains XML " +
                                                            "information needed for the ActiveFields to refresh\nproperly. The restore sheet is named " +
                                                            "\"" + ActiveFieldRestoreSheetName + "\""}

        };
        /// <summary>
        /// Bare function names, all upper case, with no "=" or "(". FdsFormula's "FDS" is listed,
        /// FdsLiveFormula's "FDSLIVE" is not, and "FDSOFFSET" is the text that OffsetReplaceExpr
        /// introduces.
        /// </summary>
        public static string[] AllFdsFormulas =
        {
            "FDS", "FDSN", "FDSZ", "FDSB", "FDSC", "FDSR", "FDSRN", "FDSRZ", "FDSRB", "FDSRC", "FDSTHIS", "NUMSONLY", 
            "FSUM", "FAVG", "FMEDIAN", "FCOUNT", "FUP", "FDOWN", "FZERO", "FMIN", "FMAX", "FSTD", "FPERCENTILE", "FPTILE", 
            "FWAVG", "FWSUM", "FHAVG", "FHWAVG", "FSTDS", "FWSTD", "FWSTDS", "FWPERCENTILE", "FWMEDIAN", "FISERROR", 
            "FSUMIF", "FRANK", "FDSFQL", "FDSOFFSET", "CYDADEX"
        };

        /// <summary>
        /// Equal to the "OFFSET(" entry of VolatileFormulas. Replacing it with OffsetReplaceExpr
        /// turns "=OFFSET(A1,1,0)" into "=FDSOFFSET(A1,1,0)". Because the replacement itself
        /// contains "OFFSET(", a second plain replace over the same text would give
        /// "=FDSFDSOFFSET(A1,1,0)".
        /// </summary>
        public static string OffsetSearchExpr = "OFFSET(";
        public static string OffsetReplaceExpr = "FDSOFFSET(";

        /// <summary>
        /// Thirteen rows whose labels equal the StatisticsId values, though the two are listed in a
        /// different order, so pair them by value, not by position.
        /// </summary>
        public static string[,] AllStatistics =
        {
            {"Number of Volatile Codes",                      "Gets the number of volatiles codes in this workbook."},
            {"Number of =FDS Audit Named Ranges",             "Gets the number of names for each worksheet that have been created by an =FDS Code."},
            {"Number of Named Ranges",                        "Gets the number of names for each worksheet."},
            {"Number of Third-party Add-in Named Ranges",     "Gets the number of Third-party Add-in Named Ranges"},
            {"Number of Named Ranges with Errors",            "Gets the number of Named Rages with Errors"},
            {"Number of FDS Codes",                           "Counts the number of FDS Codes in this workbook."},
            {"Number of FDSLIVE Codes",                       "Counts the number of FDSLIVE codes in this workbook."},
            {"Number of Conditional Formatting Rules",        "Counts the number of conditional formatting rules in the active workbook"},            
            {"=FDS Cache Type",                               "Checks whether the cachesheet is encoded in XML (=FDS 2.0) or Binary."},
            {"XLL Version",                                   "Acquires the running version of XLL (i.e. =FDS 2.0, or Legacy)"},
            {"Workbook Size",                                 "Gets the size of the current workbook."},
            {"Number of Used Cells",                          "Gets the number of cells used in each worksheet."},
            {"Direction of =FDS search order",                "Gets the direction of search order for =FDS codes in the workbook."}
        };

        /// <summary>
        /// A single row; its label equals OptimizerId.SearchForArrayCandidates.
        /// </summary>
        public static string[,] AllOptimizations =
        {
            {"Search for formulas that can be combined into arrays",      "Looks for =FDS formulas in the workbook that can be combined into a formula-array for faster processing."}
        };

        /// <summary>
        /// Values are set explicitly from 0 to 6, so casts to and from int stay the same if members
        /// are reordered. None is 0 and is therefore default(MeasureUnits).
        /// </summary>
        public enum MeasureUnits
        {
            None          = 0,
            TimeSpan      = 1,
            MBs           = 2,
            Codes         = 3,
            Cells         = 4,
            Names         = 5,
            String        = 6
        }

        #region Public Constants

        /// <summary>
        /// These are const, so the values are fixed at compile time, and each equals a first-column
        /// label of AllIterators.
        /// </summary>
        public class IteratorId
        {
            public const string HarmonizedWorksheet      = "Refresh Worksheet";
            public const string HarmonizedWorkbook       = "Refresh Workbook";
            public const string HarmonizedSelection      = "Refresh Selection";
            public const string FdsCodeRefresh           = "Refresh All =FDS Codes";
            public const string AllActiveGraphsRefresh   = "Refresh All ActiveGraphs";
            public const string AllActiveFieldsRefresh   = "Refresh All ActiveFields";
            public const string DataDownloading          = "Data Downloading";
        }
        /// <summary>
        /// Values include the "n. " numbering and must match the first column of AllActions
        /// exactly.
        /// </summary>
        public class ActionsId
        {
            public const string VolatileCodeCheck                = "1. Volatile Code Check";
            public const string DeleteAuditValidationAndNamedRanges    = "2. Delete =FDS Audit Validation Objects & Named Ranges";
            public const string DeleteCachesheet                       = "3. Delete =FDS Cache";
            public const string ResolveRefErrorCausedByFdsName         = "4. Resolve #REF errors";
            public const string FixCorruptActiveFields                 = "5. Fix Corrupted ActiveFields";
            public const string RemoveConditionalFormatting            = "6. Remove All Conditional Formatting";
            public const string DeleteThirdPartyNames                  = "7. Delete Third-party Add-in Named Ranges";
            public const string DeleteNamesWithError                   = "8. Delete Named Ranges with Errors";
            public const string DeleteAllNamedRanges                   = "9. Delete All Named Ranges";
            public const string MakeSheetsVisible                      = "10. Make All Worksheets Visible";
            public const string CopyCache                              = "11. Copy Cache to Clipboard";
            public const string SetSearchOrder                         = "12. Set direction of =FDS search order";
            public const string ShowActiveFieldRestoreSheet            = "13. Show ActiveField Restore Sheet";
        }
        /// <summary>
        /// Each value matches one first-column label of AllStatistics; the member names use Get/Cnt
        /// prefixes that the labels do not.
        /// </summary>
        public class StatisticsId
        {
            public const string CntVolatileCodes            = "Number of Volatile Codes";
            public const string CachesheetType              = "=FDS Cache Type";
            public const string GetAuditNamesCount          = "Number of =FDS Audit Named Ranges";
            public const string CntThirdPartyNames          = "Number of Third-party Add-in Named Ranges";
            public const string CntNamesWithError           = "Number of Named Ranges with Errors";
            public const string GetFdsCodes                 = "Number of FDS Codes";
            public const string GetFDSLIVECodes             = "Number of FDSLIVE Codes";
            public const string GetUsedCellCount            = "Number of Used Cells";
            public const string GetNamesCount               = "Number of Named Ranges";
            public const string WorkbookSize                = "Workbook Size";
            public const string GetXllVersion               = "XLL Version";
            public const string CntCndFmtRules              = "Number of Conditional Formatting Rules";
            public const string GetSearchOrder              = "Direction of =FDS search order";
        }

        /// <summary>
        /// Must stay equal to the single label in AllOptimizations.
        /// </summary>
        public class OptimizerId
        {
            public const string SearchForArrayCandidates        = "Search for formulas that can be combined into arrays";
        }
        #endregion
    }
}
