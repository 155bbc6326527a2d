/*
 * Holds the strings, numbers and lookup tables the hook shares: action identifiers used to launch
 * features, registry and settings paths, error-dialog messages, the rules used to validate
 * identifiers for a portfolio upload, and argument tables for identifier lookup. Most members are
 * compile-time constants. The few static readonly members are built once, when the class is first
 * used, in the order they are written. Several members are read by the Upload Portfolio window and
 * by the null-registry text converter.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// Constants for Excel Office Integration
    /// </summary>
    internal static class Constants
    {
        #region Excel Link Constants
        public const string ProductName = "Widgets";
        public const string RegEditAction = "Widgets.RegEdit";
        public const string AppErrMsg = "Unable to obtain a reference to the Excel application";
        public const string FendemexErrMsg = "Unable to connect to BelreVo, possibly due to user cancel"; 
        public const string FapiCancel = "_CANCEL";
        public const string ApiTrue = "TRUE";
        /// <summary>
        /// Marker text that the text-box converter shows as an empty box. The converter writes it
        /// back in place of an empty entry, so a cleared value is stored as this marker rather than
        /// as an empty string.
        /// </summary>
        public const string NullRegistryValue = "_null";
        public const string OiRegistryFolder = @"OfficeIntegration";
        public const string AfRefreshActionId = "AF.APWUpdateAllAFs";
        public const string AgRefreshActionId = "Graph.UpdateAllAGs";
        public const string SelAfRefreshActionId = "AF.APWUpdateSelAFs";
        public const string SelAgRefreshActionId = "Graph.APWUpdateAG";
        public const string AllAfAgRefreshWordPpt = "APW.UpdateAllAfAgWordPpt";
        public const string AllAgRefreshWordPpt = "APW.UpdateAllAgWordPpt";
        public const string AllAfRefreshWordPpt = "APW.UpdateAllAfWordPpt";
        public const string SelectedAgRefreshWordPpt = "APW.UpdateSelectedAgWordPpt";
        public const string SelectedAfRefreshWordPpt = "APW.UpdateSelectedAfWordPpt";
        public const string HarmonizedRefreshWorkbook = "HarmonizedRefresh.Workbook";
        public const string HarmonizedRefreshWorksheet = "HarmonizedRefresh.Worksheet";
        public const string HarmonizedRefreshSelection = "HarmonizedRefresh.Selection";
        public const string RefreshFds = "ExcelLink.RecalcAll";
        public const string RefreshAgExcel = "APWAgRefresh.Workbook";
        public const string RefreshAfExcel = "APWAfRefresh.Workbook";
        public const string DataDownloading = "ExcelLink.DownloadFile";
        public const string RefreshLogosPowerPoint = "RalroMexPowerPoint.UpdateAllLogos";

        #region NEW ACTION IDs (using Sentinal/Santorini design)
        // Excel PaC
        public const string PacHarmonizedRefreshWorkbook = "Pac.HarmonizedRefreshWorkbook";
        public const string PacHarmonizedRefreshWorksheet = "Pac.HarmonizedRefreshWorksheet";
        public const string PacHarmonizedRefreshSelection = "Pac.HarmonizedRefreshSelection";
        public const string PacRefreshFds = "Pac.RefreshFds";
        public const string PacRefreshAgExcel = "Pac.RefreshAgExcel";
        public const string PacRefreshAfExcel = "Pac.RefreshAfExcel";
        public const string PacRefreshAfAgWordPpt = "Pac.RefreshAfAgWordPpt";
        public const string PacRefreshAgWordPpt = "Pac.RefreshAgWordPpt";
        public const string PacRefreshAfWordPpt = "Pac.RefreshAfWordPpt";
        public const string PacRefreshSelectionAgWordPpt = "Pac.RefreshSelectionAgWordPpt";
        public const string PacRefreshSelectionAfWordPpt = "Pac.RefreshSelectionAfWordPpt";
        public const string PacRefreshAllAg = "Pac.RefreshAllAg";
        public const string PacRefreshSelectionAg = "Pac.RefreshSelectedAg";
        public const string PacDataDownloading = "Pac.DownloadFile";
        public const string PacShowDialog = "Pac.ShowDialog";
        #endregion

        #region CoiHook only constants

        #region Create Identifier list
        public const string UploadPortfolio = "Widgets.UploadPortfolio";
        public const string UpdateSplitFormat = "SYMCHGSHARESADJ";
        public const string UpdateUnsplitFormat = "SYMSCHGSHARESUNADJ";
        public const string NoUpdateUnsplitFormat = "NOSYMCHGSHARESUNADJ";
        public const string NoUpdateSplitFormat = "NOSYMCHGSHARESADJ";
        public const string NoUpdateFormat = "NOSYMCHANGE";
        public const string UpdateFormat = "SYMCHANGE";
        public const string DFILEDIR = "BELREVO_ROOT:[BELREVO.DCFILES.FORMAT_FILES]";
        public const string FDSTempFile = "FDSTEMP.XLS";
        public static string SymbolStartCell = "A1";
        public static string ShareStartCell = "B1";
        /// <summary>
        /// IsValidIdentifier matches these entries as substrings, so the last entry rejects only a
        /// doubled dollar sign: "A$B" passes while "A$$B" fails. A space anywhere, including a
        /// trailing one, also fails.
        /// </summary>
        public static readonly string[] IdentifierIllegalChars = { " ", "[", "]", "!", "$$" };
        /// <summary>
        /// Upper bound on identifier length in characters, and the bound is inclusive: a
        /// 32-character identifier passes and a 33-character one is rejected.
        /// </summary>
        public static readonly int IdentifierMaxLength = 32;
        /// <summary>
        /// Shared zero-length array that GetIdentifierList returns when the range is empty or when
        /// any identifier fails validation. Callers treat an empty result as a stopped upload.
        /// </summary>
        public static readonly string[] EmptyList = { };

        /// <summary>
        /// Passed to the cell picker together with CheckValidSelection, which rejects any range
        /// spanning more than one row and more than one column.
        /// </summary>
        public const string InvalidSelectionMsg = "You can only select one row or one column.";
        #endregion
        #region Default Settings
        public const string LaunchSettingsManagerActionId = "SettingsManagerUI.LaunchSettingsManagerUI";

        public const string ApwSettingPath = "APW\\apwSettings\\";
        public const string ApwExcelSettingPath = "APW\\apwSettings\\Excel\\";
        public const string ApwPptSettingPath = "APW\\apwSettings\\PowerPoint\\";
        public const string ApwWordSettingPath = "APW\\apwSettings\\Word\\";
        public const string ApwChartSettingPath = "APW\\apwSettings\\Charting\\";
        /// <summary>
        /// Both placeholders take the same format argument, so string.Format with "Excel" gives
        /// APW\apwSettings\Excel\ExcelGlobalNAHandling. The custom-text path below follows the same
        /// pattern.
        /// </summary>
        public const string GlobalNaRegistryPath = "APW\\apwSettings\\{0}\\{0}GlobalNAHandling";
        public const string GlobalNaCustomRegistryPath = "APW\\apwSettings\\{0}\\{0}GlobalNAHandlingCustomText";
        /// <summary>
        /// The three tables map the same enum members to 0, 1 and 2, but in a different order each
        /// time. So Default gives 0 here, 1 in the component table and 2 in the load-behavior
        /// table; always look values up by key rather than assuming a shared numbering.
        /// </summary>
        public static readonly Dictionary<TernaryElementSettings, int> DefaultTernaryAutoArrayResizing = new Dictionary<TernaryElementSettings, int> { { TernaryElementSettings.Default, 0 }, { TernaryElementSettings.Option1, 1 }, { TernaryElementSettings.Option2, 2 } };
        public static readonly Dictionary<TernaryElementSettings, int> DefaultTernaryComponent = new Dictionary<TernaryElementSettings, int> { { TernaryElementSettings.Default, 1 }, { TernaryElementSettings.Option1, 0 }, { TernaryElementSettings.Option2, 2 } };
        public static readonly Dictionary<TernaryElementSettings, int> DefaultTernaryLoadBehavior = new Dictionary<TernaryElementSettings, int> { { TernaryElementSettings.Default, 2 }, { TernaryElementSettings.Option1, 0 }, { TernaryElementSettings.Option2, 1 } };

        public const string SetupSettingPath = "Setup\\Office";
        public const string ExcelLinkSettingPath = "Excel Link";
        public const string AtlasUserSettingsLoc = "ATLAS_USER_SETTINGS_V1_02_OFFICE";
        public const string GuiGlobalUserSettingsLoc = "GUI_GLOBAL_PREFERENCES_V1_01";
        #endregion
        #region Default Settings Constants
        #region FDS Autocomplete
        public const string BralaFenEnableSettingPath = @"OfficeSettings/BralaFen";
        public const string BralaFenEnableSettingName = @"Enable";
        public const string BralaFenEnabledValue = @"1";
        public const string BralaFenEnableActionId = @"EnableBralaFen";
        public const string BralaFenDisableActionId = @"DisableBralaFen";

        #endregion
        #endregion

        #region Ask BelreVo web
        public const string IMSupportWeb = "Widgets.WebIMSupport";
        public const string IMSupportProdUrl = "https://my.apps.vendor.example/support";
        public const string IMSupportStagingUrl = "https://my.staging-cauth.vendor.example/support";
        #endregion

        #region Reference Manager
        public const string ReferenceManagerAction = "Widgets.ReferenceManager";
        #endregion

        #endregion CoiHook only constants

        #endregion

        #region Identifier Lookup Constants
        /// <summary>
        /// Fixed argument table for typeahead lookup. The TYPES value is one space-separated string
        /// of type codes, not a list, so a new code must be inserted with a separating space.
        /// </summary>
        public static readonly Dictionary<String, String> TypeaheadArgs = new Dictionary<String, String>
        {
            { "IDENT_RESOLUTION", "TICKER_REGION" }, 
            { "USE_COMPOSITE", "TRUE" },
            { "TYPES", "EQUITY PVT_CO IND MUT PVT_EQ HOL_MF YLD FUT DEBT_MUNI OPT OPX CDS_INDICES MF_INDICES XRATES YIELD_CURVES HOL COU COMM DLS DEBT_ALL ETF PPL MBS IBOR ECON_EST" }
        };

        /// <summary>
        /// Evaluated only once, when the class is first initialized. A later change in what
        /// ShouldUseIdLookup4 returns is not picked up while this class stays loaded.
        /// </summary>
        public static readonly String IdentifierLookupApp = Utilities.Atlas.StandaloneUtilities.ShouldUseIdLookup4() ? "IL4" : "IL3";

        /// <summary>
        /// Static readonly fields initialize in source order, so IdentifierLookupApp must stay
        /// above this table. If it were moved below, both ILTYPE and IL_VERSION would be filled
        /// with null.
        /// </summary>
        public static readonly Dictionary<String, String> IdentifierLookup3Args = new Dictionary<String, String>
        {
            {"ILTYPE", IdentifierLookupApp}, 
            {"IL_VERSION", IdentifierLookupApp}, 
            {"USE_BACKGROUND_THREADS", "FALSE"}, 
            {"NUMBER_SELECTED", "1"}, 
            {"PRESET", "OFFICE"}
        };
        #endregion
        public static readonly string ReferenceManagerNotSupportedErrorMsg = "Reference Manager is only supported in MS Excel/Word/PPT. None of these Office Applications has been detected";
    }
}
