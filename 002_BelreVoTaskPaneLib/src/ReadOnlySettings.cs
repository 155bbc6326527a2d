/*
 * Exposes switches read from the Sidebar registry path and writes none of them. Nine booleans go
 * through LazyRegistryBool, each built with false as its default argument; two integers are
 * fetched through RegistryHelper and then held in nullable fields.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Settings the sidebar only reads (HKCU\Software\BelreVo\Sidebar): switches for support and
    /// tuning, read once per process.
    /// </summary>
    public static class ReadOnlySettings
    {
        /// <summary>
        /// A relative path that LazyRegistryBool and RegistryHelper each receive together with the
        /// value name.
        /// </summary>
        private const string RegistryPath = "Sidebar";

        /// <summary>
        /// Static readonly, so each wrapper is built once, before the class's first use; the
        /// registry is read inside LazyRegistryBool, not here.
        /// </summary>
        private static readonly LazyRegistryBool _enableDebugTab = new LazyRegistryBool(RegistryPath, "EnableDebugTab", false);
        private static readonly LazyRegistryBool _redrawDuringResize = new LazyRegistryBool(RegistryPath, "RedrawDuringResize", false);
        private static readonly LazyRegistryBool _preLoadAllTabs = new LazyRegistryBool(RegistryPath, "PreLoadAllTabs", false);
        private static readonly LazyRegistryBool _loadSidebarOnInit = new LazyRegistryBool(RegistryPath, "LoadSidebarOnInit", false);
        private static readonly LazyRegistryBool _disableSDMSheetCheck = new LazyRegistryBool(RegistryPath, "DisableSDMSheetCheck", false);
        private static readonly LazyRegistryBool _disableErrorsToUsageLog = new LazyRegistryBool(RegistryPath, "DisableErrorsToUsageLog", false);
        private static readonly LazyRegistryBool _allowNonInhouseErrorsToUsageLog = new LazyRegistryBool(RegistryPath, "AllowNonInhouseErrorsToUsageLog", false);
        private static readonly LazyRegistryBool _disableDmHotKeys = new LazyRegistryBool(RegistryPath, "DisableDmHotKeys", false);
        private static readonly LazyRegistryBool _disableBlankPaneFix = new LazyRegistryBool(RegistryPath, "DisableBlankPaneFix", false);
        /// <summary>
        /// Null until first asked for; MaxPreviewSize and InsertPaneBufferTimeInMilliseconds store
        /// their first result here, so a registry change made later is not seen in this process.
        /// They pass 100 and 250 to RegistryHelper as the third argument.
        /// </summary>
        private static int? _maxPreviewSize;
        private static int? _insertPaneBufferTime;

        /// <summary>
        /// Each property only forwards to its wrapper's Value.
        /// </summary>
        public static bool EnableDebugTab => _enableDebugTab.Value;
        public static bool RedrawDuringResize => _redrawDuringResize.Value;
        public static bool PreLoadAllTabs => _preLoadAllTabs.Value;
        public static bool LoadSidebarOnInit => _loadSidebarOnInit.Value;
        public static bool DisableSDMSheetCheck => _disableSDMSheetCheck.Value;
        public static bool DisableErrorsToUsageLog => _disableErrorsToUsageLog.Value;
        public static bool AllowNonInhouseErrorsToUsageLog => _allowNonInhouseErrorsToUsageLog.Value;
        public static bool DisableDmHotKeys => _disableDmHotKeys.Value;
        public static bool DisableBlankPaneFix => _disableBlankPaneFix.Value;

        /// <summary>
        /// Rows and columns a highlight or preview shows at most, per area.
        /// </summary>
        public static int MaxPreviewSize => (_maxPreviewSize ?? (_maxPreviewSize = RegistryHelper.GetRegistryIntSetting(RegistryPath, "MaxPreviewSize", 100))).Value;

        /// <summary>
        /// How long the insert pane waits for more changes before it updates.
        /// </summary>
        public static int InsertPaneBufferTimeInMilliseconds => (_insertPaneBufferTime ?? (_insertPaneBufferTime = RegistryHelper.GetRegistryIntSetting(RegistryPath, "InsertPaneBufferTimeInMilliseconds", 250))).Value;
    }
}
