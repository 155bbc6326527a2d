using System;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using PowerPointAppClass = Microsoft.Office.Interop.PowerPoint.Application;
using ExcelAppClass = Microsoft.Office.Interop.Excel.Application;
using OutlookAppClass = Microsoft.Office.Interop.Outlook.Application;
using WordAppClass = Microsoft.Office.Interop.Word.Application;
using System.Windows.Forms;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Globals for the BelreVo Excel Sidebar, this is a singleton implementation
    /// </summary>
    public static class Globals
    {
        public static class UI
        {
            /// <summary>
            /// The hover colours below reuse this value, so changing it changes them as well.
            /// </summary>
            public static Color FDSMediumBlue = System.Drawing.Color.FromArgb(0, 102, 204);

            public static Color TitleBarActivatedColor = System.Drawing.Color.FromArgb(0, 51, 102);

            public static Color TitleBarTextColor = System.Drawing.Color.White;

            public static Color TitleBarActivatedTextColor = System.Drawing.Color.White;

            public static Color TitleBarHoverColor = FDSMediumBlue;

            public static Color TitleBarColor = System.Drawing.Color.FromArgb(75, 75, 75);

            public static Font TitleBarFont = new System.Drawing.Font(new System.Drawing.FontFamily("Arial"), 10F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Bold))));

            public static Color CloseButtonColor = System.Drawing.Color.FromArgb(100, 100, 100);

            public static Color CloseButtonHoverColor = FDSMediumBlue;

            public static Color CloseButtonBorderColor = System.Drawing.Color.FromArgb(50, 50, 50);

            public static int CloseButtonBorderWidth = 1;

            public static Size CloseButtonSize = new Size(20, 20);

            public static int CloseButtonInset = 2;

            public static int CloseButtonPadding = 6;

            public static string TaskPaneTitle = "BelreVo Sidebar";
        }

        /// <summary>
        /// Commonly used constant values
        /// </summary>
        public static class Constants
        {
            // Application names as returned by
            // excel.Application.Name (or pptPres.Application.Name)
            public const string ExcelAppName = "Microsoft Excel";
            public const string WordAppName = "Microsoft Word";
            public const string PPTAppName = "Microsoft PowerPoint";
            public const string OutlookAppName = "Outlook";

            // Application short-form name for logging
            public const string ExcelAppShortName = "Excel";
            public const string WordAppShortName = "Word";
            public const string PPTAppShortName = "PowerPoint";

            // App not supported.
            public const string AppNotSupportedErrorMsg =
                "Sidebar is only supported in MS Excel/Word/PPT/Outlook. None of these Office Applications has been detected";

            /// <summary>
            /// The config file containing the XML path panes layout (undock buttons).
            /// </summary>
            public const string PaneConfigFileName = "PaneConfig.dat";

            /// Failsafe log file
            public const string FailsafeLog = "SidebarFailsafeLog.log";

            // Action ID's
            // NOTE: There should also be a Continuity action for each of these with
            // the same action ID but with "Sidebar." prepended (e.g. Sidebar.AppDisconnect
            // for AppDisconnect)
            public const string ActionIDPrefix = "Sidebar.";
            public const string ActionIDDisconnect = "AppDisconnect";
            public const string ActionIDDocBeforeClose = "DocBeforeClose";
            public const string ActionIDToggle = "ToggleVisibility";
            public const string ActionIDShowInCurrentWindow = "ShowInCurrentWindow";
            public const string ActionIDShowAndAction = "ShowAndAction";
            public const string ActionIDAppointmentSnapshot = "AppointmentSnapshot";
            public const string ActionIDSetFocus = "SetFocus";
            public const string ActionIDSwapFocus = "SwapFocus";
            public const string ActionIDActivateDetailTab = "ShowDetailTab";
            public const string ActionIDActivateInsertTab = "ShowInsertTab";
            public const string ActionIDActivateEditTab = "ShowEditTab";
            public const string ActionIDActivatePitchlyTab = "ShowPitchlyTab";
            public const string ActionIDActivateOiRemoteTab = "ShowOiRemoteTab";
            public const string ActionIDActivateCloudRefreshTab = "ShowCloudRefreshTab";
            public const string ActionIDManageHotkeys = "ManageHotkeys";
            /// <summary>
            /// Several chart action IDs below share a value between PowerPoint and Word, so those
            /// hosts dispatch to the same action.
            /// </summary>
            public const string ActionIDRevertToDefaults = "RevertToDefaults";
            public const string ActionIDSetDockedWidth = "SetDockedWidth";
            public const string ActionIDSidebarSettings = "SidebarSettings";
            public const string ActionIDNextTab = "NextTab";
            public const string ActionIDPreviousTab = "PreviousTab";
            public const string ActionIDApplicationSave = "ApplicationSave";
            public const string ActionIDExcelLaunchChartEdit = "Graph.APWEditAGOnline";
            public const string ActionIDExcelRefreshChart = "Graph.APWUpdateAG";
            public const string ActionIDExcelLaunchChartFormatter = "Graph.FormatAG";
            public const string ActionIDExcelLaunchChartAnnotations = "Graph.EditAnnotationsOnline";
            public const string ActionIDPPTLaunchChartEdit = "Graph.EditAgFromCoiEvent";
            public const string ActionIDPPTRefreshChart = "Graph.RefreshAgFromCoiEvent";
            public const string ActionIDPPTLaunchChartFormatter = "Graph.FormatAgFromCoiEvent";
            public const string ActionIDPPTLaunchChartAnnotations = "Graph.AnnotateAgFromCoiEvent";
            public const string ActionIDWordLaunchChartEdit = "Graph.EditAgFromCoiEvent";
            public const string ActionIDWordRefreshChart = "Graph.RefreshAgFromCoiEvent";
            public const string ActionIDWordLaunchChartFormatter = "Graph.FormatAgFromCoiEvent";
            public const string ActionIDWordLaunchChartAnnotations = "Graph.AnnotateAgFromCoiEvent";
            public const string ActionIDLaunchReferenceManager = "Widgets.ReferenceManager";
            public const string ActionIDShowXLinkLinkedItems = "RalroMexExcel.ShowLinkedItems";
            public const string ActionIDLaunchSDM = "RalroMexExcel.LaunchSourceDocumentManager";
            public const string ActionIDFdsRecalcStart = "FdsCodeRecalc_StartNotification";
            public const string ActionIDFdsRecalcEnd = "FdsCodeRecalc_EndNotification";
            public const string ActionIDAGRefreshStart = "ActiveGraphRefresh_StartNotification";
            /// <summary>
            /// Unlike the other IDs, this one contains spaces.
            /// </summary>
            public const string ActionIDAGRefreshEnd = "ActiveGraphRefresh_EndNotification";
            public const string ActionIdToggleTroubleshootingTab = "Toggle Help Tab";
            public const string ActionIDPausePolling = "PausePolling";
            public const string ActionIDResumePolling = "ResumePolling";
            public const string ActionIDHighlightActiveFields = "HighlightActiveFields";
            public const string ActionIDUnhighlightActiveFields = "UnhighlightActiveFields";
            public const string ActionIDAnalyzeTextOfSelection = "AnalyzeTextOfSelection";
            public const string ActionIDCreateNoteFromSelection = "CreateNoteFromSelection";
            public const string ActionIDProcessLink = "ProcessLink";
            public const string ActionIDLaunchEventCalendarInterface = "LaunchEventCalendarInterface";
            public const string ActionIDRevertToTabsDefaults = "RevertToDefaultsTabs";
            public const string ActionIDToggleAllowDragAndDropTabs = "ToggleAllowDragAndDropTabs";
            public const string ActionIDRestoreExpanderState = "RestoreExpanderState";
            public const string ActionIDReParent = "ReParent";
            public const string ActionIDWinChange = "WindowChange";

            /// <summary>
            /// the max size of a class name
            /// </summary>
            public const int MaxClassNameSize = 256;

            // Hide the sidebar until the app is shown
            public const string MenuVisibleSetting = "Sidebar.Visible";

            // BelreVo.Utilities.Office.LinkAction enum in BelreVo.Utilities.Office doesn't contain these
            // values, so Globals.Constants has to utilize them instead
            public const string LinkAddressShowReport = "ShowReport";
            public const string LinkAddressCalendarSubscription = "CalendarSubscription";

            /// <summary>
            /// Sidebar product name to use for the continuity undo
            /// </summary>
            public const string UndoProductName = "SidebarUndo";

            /// <summary>
            /// Sidebar product name for the hotkeys(Hotkey Manager) settings UI
            /// </summary>
            public const string HotkeyProductName = "Sidebar";

            /// <summary>
            /// This value is required for the hotkey manager.
            /// Important: the value can not contain white spaces
            /// This value is usually the same with the value of HotkeyUtilityControl.HotkeyProductName
            /// </summary>
            public const string HotkeyProductFriendlyName = "BelreVo Sidebar";

            /// <summary>
            /// hotkey category name for the hotkeys(Hotkey Manager) settings UI
            /// </summary>
            public const string HotkeyCategoryName = "Sidebar";

            /// <summary>
            /// A bool value indicates whether the hotkeys mappings are
            /// persisted in the FS registry
            /// </summary>
            public const bool HotkeyPersistMappings = true;

            // Register value names for the Expand All / Collapse All setting in the OI Audit Info tab.
            public const string DetailAuditExpandCollapseAllSetting = "DetailAuditExpandAll";
            public const string DetailAuditLowerTreeViewExpandCollapseAllSetting =
                "DetailAuditLowerTreeViewExpandAll";

            /// <summary>
            /// Indicates whether a dialog should prompt the user with respect to the maximum cells per
            /// search.
            /// </summary>
            public const string SAMaxCellPrompt = "SAMaxCellPrompt";

            /// <summary>
            /// Key for general sidebar settings.
            /// </summary>
            public const string BaseSettingsRegistryPath = @"Sidebar\Settings";

            // Used for local representations of date
            public const string DateFormatLocal = "M/d/yyyy";
            public const string DateFormatMMDDYYYY = "MM/dd/yyyy";
            /// <summary>
            /// This format includes a trailing semicolon, unlike the matching local format above.
            /// </summary>
            public const string DateFormatMDYYYY = "M/d/yyyy;";
            public const string DateFormatDDMMYYYY = "dd/MM/yyyy";
            public const string DateFormatDMYYYY = "d/M/yyyy";

            // Decimal point
            public const string DecimalFormatTwoPlaces = "#,##0.00";

            // Prefixes
            public const string DMXLPrefix = "RalroMexExcel.";
            public const string LocalFilePathPrefix = "file:///";

            /// <summary>
            /// Fake URL so that the Transitory Browser will have something to load and synchronize with
            /// </summary>
            public const string TransitoryBrowserUrl = "https://reports.example/excel/sidebar/htmlreport";

            /// <summary>
            /// Name of the Source Document Manager (SDM) which will appear in the URL of the SDM after
            /// the fragment of the URL (the piece after the '#') begins with the string "document=".
            /// </summary>
            public const string FdsDocumentUrlMask = "BelreVo Source Document Collection";

            public const int MaxCellAddressesToFetch = 1000;

            /// <summary>
            /// GUID to identify a browser interop object
            /// </summary>
            public const string GuidForBrowserInterop = "{9E12D7E4-11EC-4292-B87F-DA400C9B8DBD}";

            /// <summary>
            /// GUID to identify a browser window
            /// </summary>
            public const string GuidForBrowserWindow = "{b52d8104-d3d2-4734-915e-de94c8396a84}";

            /// <summary>
            /// GUID to identify an ContextMenu interop object
            /// </summary>
            public const string GuidForContextMenu = "{d2e1387d-a43a-4fd8-b3c1-81da0d1eb4c5}";

            /// <summary>
            /// GUID to identify a Presentation interop object
            /// </summary>
            public const string GuidForPresentation = "{4d8ced51-8c07-4dff-b117-26403e31caee}";

            /// <summary>
            /// GUID to identify an IdWidget interop object
            /// </summary>
            public const string GuidForIdWidget = "{970B3787-2CF3-4dee-AB58-9801E491B640}";

            /// <summary>
            /// Guid for RalroMex COM Shim
            /// </summary>
            public const string GuidForDMCoiCom_NET = "{6fbf8496-a00a-44d3-a0c8-f34beded564a}";

            /// <summary>
            /// Guid for RalroMex Fast Track NET Assembly
            /// </summary>
            public const string GuidForDMFastTrack_NET = "{c6649ab9-7004-4cd5-bc46-71c4de99c3ab}";

            /// <summary>
            /// Guid for RalroMex Excel Assembly
            /// </summary>
            public const string GuidForRensaLor_NET = "{71fb243b-9c33-4091-a1f4-cb2d25d0ae8b}";

            /// <summary>
            /// Guid for RalroMex PowerPoint Assembly
            /// </summary>
            public const string GuidForDMPreslinkPPT_NET = "{29c97df2-a5cb-43b7-ba2e-4d132fbb0fde}";

            /// <summary>
            /// Detail tab id
            /// </summary>
            public static string TabIdDetail = "Detail";

            /// <summary>
            /// Insert tab id
            /// </summary>
            public static string TabIdInsert = "Insert";

            /// <summary>
            /// Edit tab id
            /// </summary>
            public static string TabIdEdit = "Edit";

            /// <summary>
            /// TroubleShooting tab id
            /// </summary>
            public static string TabIdTroubleshooting = "Help";

            /// <summary>
            /// OIRemote tab id
            /// </summary>
            public static string TabIdDebug = "Debug";

            /// <summary>
            /// Pitchly tab id
            /// </summary>
            public static string TabIdPitchly = "Pitchly";

            /// <summary>
            /// Cloud Refresh Tab
            /// </summary>
            public static string TabIdCloudRefresh = "CloudRefresh";

            /// <summary>
            /// Outlook Tab id - Only used for Outlook
            /// </summary>
            public static string TabIdOutlookMain = "OutlookMain";


            /// <summary>
            /// The default display name of the Detail tab
            /// </summary>
            public static string TabDisplayNameDetail = Properties.Resources.Detail;

            /// <summary>
            /// The default display name of the Insert tab
            /// </summary>
            public static string TabDisplayNameInsert = Properties.Resources.Insert;

            /// <summary>
            /// The default display name of the Edit tab
            /// </summary>
            public static string TabDisplayNameEdit = Properties.Resources.Edit;

            /// <summary>
            /// The default display name of the Help tab
            /// </summary>
            public static string TabDisplayNameTroubleshooting = Properties.Resources.Help;

            /// <summary>
            /// The default display name of the Debug tab
            /// </summary>
            public static string TabDisplayNameDebug = "Debug";

            /// <summary>
            /// The default display name of the Outlook Main tab
            /// </summary>
            public static string TabDisplayNameOutlookMain = "OutlookMain";

            /// <summary>
            /// The default display name of the Pitchly tab
            /// </summary>
            public static string TabDisplayNamePitchly = "Pitchly";

            /// <summary>
            /// The default display name of the Cloud Refresh tab
            /// </summary>
            public static string TabDisplayNameCloudRefresh = "Cloud Refresh";
        }

        /// <summary>
        /// Volatile so a change made on one thread is seen by others without a lock; it does not
        /// make check-then-set atomic.
        /// </summary>
        public static volatile bool DbOrderDialogLock = false;
        private static IntPtr _sidebarSettingsDialoghandle = IntPtr.Zero;
        /// <summary>
        /// Starts with an empty delegate so raising the event never needs a null check.
        /// </summary>
        public static EventHandler SidebarClosing = delegate { };
        private static DMPresLink _preslinkInstance;

        /// <summary>
        /// Preslink singleton instance
        /// </summary>
        public static DMPresLink PreslinkInstance
        {
            // Lazy creation without a lock; two threads reading it first at the same time could
            // each build an instance.
            get { return _preslinkInstance ?? (_preslinkInstance = new DMPresLink()); }
        }

        public static Form HostingForm { get; set; }

        public static System.Windows.Forms.UserControl HostingUserControl { get; set; }

        public static ICoiDirectorInternal CoiDirector { get; set; }

        /// <summary>
        /// Gets handle to top-level Office window
        /// </summary>
        /// <param name="hwnd">handle to Office Window</param>
        /// <returns>true if Office has a window, false if no window found</returns>
        public static bool GetActiveOfficeWindow(out IntPtr hwnd)
        {
            // Reads CoiDirector as it is at call time, so CoiDirector must be set before this is
            // used.
            return OfficeWindow.GetActiveOfficeWindow(CoiDirector, out hwnd);
        }

        /// <summary>
        /// Handle to the currently visible sidebar's settings dialog (if the dialog is open).
        /// </summary>
        public static IntPtr SidebarSettingsDialogHandle
        {
            get
            {
                return _sidebarSettingsDialoghandle;
            }
            set
            {
                _sidebarSettingsDialoghandle = value;
            }
        }

        private static IHotKeyConnector _hotKeyConnector;
        public static IHotKeyConnector HotKeyConnector
        {
            get { return _hotKeyConnector; }
        }
        private static object _hotKeyLock = new object();

        /// <summary>
        /// Creates a new HotkeyConnector connected to the given application handle.
        /// </summary>
        /// <param name="appHWnd"></param>
        /// <returns></returns>
        public static IHotKeyConnector NewHotKeyConnector(IntPtr appHWnd)
        {
            // The lock makes only the first call create the connector; later calls return it and
            // their handle argument is ignored.
            lock (_hotKeyLock)
            {
                if (_hotKeyConnector == null)
                {
                    // The setting is read only at creation, so changing it afterwards has no
                    // effect until the connector is rebuilt.
                    _hotKeyConnector = ReadOnlySettings.DisableDmHotKeys
                    ? (IHotKeyConnector)new FakeHotKeyConnector()
                    : (IHotKeyConnector)new HotKeyConnector(appHWnd);
                }
            }
            return _hotKeyConnector;
        }

        public static IPaneManager PaneManager { get; set; }

        #region Office App Globals

        public static bool AppIsPowerPoint
        {
            get
            {
                // Throws if OfficeAppInfo has not been set by one of the initialize methods.
                return OfficeAppInfo.Name == Constants.PPTAppName;
            }
        }

        public static bool AppIsWord
        {
            get
            {
                return OfficeAppInfo.Name == Constants.WordAppName;
            }
        }

        /// <summary>
        /// OfficeApp interop object for the currently running Office application.
        /// </summary>
        public static object OfficeApp
        {
            get
            {
                // Null before initialization, which makes ConnectedToOffice report false.
                if (OfficeApplication != null)
                {
                    return OfficeApplication.OfficeApp;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Interface to an instance of a helper class associated with the currently running Office application.
        /// </summary>
        public static OfficeApplication OfficeApplication { get; set; }

        /// <summary>
        /// Interface to an instance of a helper class associated with info about the currently running Office application.
        /// </summary>
        public static OfficeAppInfo OfficeAppInfo { get; set; }

        /// <summary>
        /// Given an object app, initialize the OfficeApplication associated
        /// with that object.
        /// </summary>
        /// <param name="app"></param>
        public static void InitializeOfficeApplication(object app)
        {
            // Type tests run in order and the first match wins; any other object throws, leaving
            // the earlier OfficeApplication and OfficeAppInfo unchanged.
            if (app is ExcelAppClass)
                OfficeApplication = new Excel.SidebarExcelApplication(app as ExcelAppClass);
            else if (app is WordAppClass)
                OfficeApplication = new Word.SidebarWordApplication(app as WordAppClass);
            else if (app is PowerPointAppClass)
                OfficeApplication = new PowerPoint.SidebarPowerPointApplication(app as PowerPointAppClass);
            else if (app is OutlookAppClass)
                OfficeApplication = new Outlook.SidebarOutlookApplication(app as OutlookAppClass);
            else
            {
                throw new NotSupportedException(Constants.AppNotSupportedErrorMsg);
            }
            // OfficeAppInfo is set only after OfficeApplication, so app-name checks read the new
            // app's info only once this line completes.
            OfficeAppInfo = OfficeApplication.GetOfficeAppInfo();
        }

        public static void InitializeFakeOfficeApplication(IntPtr handle, string appName)
        {
            // Replaces any real application set earlier, and app-name checks then compare against
            // the given name.
            OfficeApplication = new FakeOfficeApplication(handle, appName);
            OfficeAppInfo = OfficeApplication.GetOfficeAppInfo();
        }

        public static Excel.SidebarExcelApplication ExcelApplication
        {
            get
            {
                // Each of these typed accessors returns null when the connected app is of another
                // kind.
                return OfficeApplication as Excel.SidebarExcelApplication;
            }
        }

        public static Outlook.SidebarOutlookApplication OutlookApplication
        {
            get
            {
                return OfficeApplication as Outlook.SidebarOutlookApplication;
            }
        }

        public static PowerPoint.SidebarPowerPointApplication PowerPointApplication
        {
            get
            {
                return OfficeApplication as PowerPoint.SidebarPowerPointApplication;
            }
        }

        public static Word.SidebarWordApplication WordApplication
        {
            get
            {
                return OfficeApplication as Word.SidebarWordApplication;
            }
        }

        /// <summary>
        /// True if the plugin is currently connected to the target Office app.
        /// </summary>
        public static bool ConnectedToOffice
        {
            get { return OfficeApp != null; }
        }

        public static bool IsPollingPaused { get; set; }
        public static bool ShouldUseHtmlFormulaDefinitions { get; set; }

        public static bool IgnoreBounceBack { get; set; }

        #endregion
        #region Context Management

        private static ContextManagerBase _contextManager;

        /// <summary>
        /// The appropriate ContextManager object for the currently connected Office
        /// app.  Will be null if not connected to an app, if the app is an unknown
        /// type, or if the connected app is Outlook, which doesn't support the original
        /// Context Manager behavior.
        /// </summary>
        public static ContextManagerBase ContextManager
        {
            get
            {
                // If it's already there, just return it.
                if (_contextManager != null) return _contextManager;
                // If not lets determine the conext manager based on the app type
                if (OfficeAppInfo == null) return null;
                // Outlook and unknown names match no case and leave the field null, so every read
                // for them runs this switch again and returns null.
                switch (OfficeAppInfo.Name)
                {
                    case Constants.ExcelAppName:
                        _contextManager = new Excel.ExcelContextManager();
                        break;

                    case Constants.PPTAppName:
                        _contextManager = new PowerPoint.PowerPointContextManager();
                        break;

                    case Constants.WordAppName:
                        _contextManager = new Word.WordContextManager();
                        break;
                }
                return _contextManager;
            }
        }

        #endregion
        #region Registry

        private static RegistryStore _generalRegistry;
        private static AppSpecificRegStore _appSpecificRegistry;
        private static PopoutRegStore _popoutRegistry;

        /// <summary>
        /// Returns a registry 'handle' to the global registry path.
        /// </summary>
        public static RegistryStore GeneralRegistry
        {
            get
            {
                // These stores are created lazily on first use without locking and kept for the
                // life of the process.
                return _generalRegistry ?? (_generalRegistry = new RegistryStore());
            }
        }

        /// <summary>
        /// Common interface to get/set individual value in the app specific path of the sidebar settings
        /// </summary>
        public static AppSpecificRegStore ApplicationSpecificRegistry
        {
            get
            {
                return _appSpecificRegistry ?? (_appSpecificRegistry = new AppSpecificRegStore());
            }
        }

        /// <summary>
        /// Returns a registry 'handle' to the popout registry path.
        /// </summary>
        public static PopoutRegStore PopoutRegistry
        {
            get
            {
                return _popoutRegistry ?? (_popoutRegistry = new PopoutRegStore());
            }
        }

        #endregion
    }
}
