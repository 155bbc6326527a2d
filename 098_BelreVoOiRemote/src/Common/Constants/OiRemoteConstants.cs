namespace BelreVo.OiRemote.Common.Constants
{
    /// <summary>
    /// Shared names, sizes, feature ids, setting keys and registry locations. The string values
    /// have to match their counterparts in web apps, registries and feature registrations, so
    /// renaming them breaks the lookups.
    /// </summary>
    public static class OiRemoteConstants
    {
        /// <summary>
        /// The data namespace under which an Office docs' fdsOiRemotePrimitives registry value
        /// should be inserted.
        /// </summary>
        public const string FdsRegistryNamespace = "fdsOiRemotePrimitives";

        /// <summary>
        /// The API name for a dialog; used for primitives like context.invokeDialog and
        /// dialog.open
        /// </summary>
        public const string Dialog = "dialog";

        /// <summary>
        /// The API name for a sidebar; used for primitives like context.invokeSidebar
        /// </summary>
        public const string Sidebar = "sidebar";

        /// <summary>
        /// The API name for a LIMA; used for primitives like context.invokeLima
        /// </summary>
        public const string Lima = "lima";

        /// <summary>
        /// The API name for a web URL as a primitive target; used for primitives like
        /// context.invokeWebUrl
        /// </summary>
        public const string WebUrl = "weburl";

        /// <summary>
        /// The default width (in pixels) for a modal or modeless DM dialog.
        /// </summary>
        public const double DefaultWidthPx = 1100;

        /// <summary>
        /// The default height (in pixels) for a modal or modeless DM dialog.
        /// </summary>
        public const double DefaultHeightPx = 600;

        /// <summary>
        /// The default width (in screen percentage) for a modal or modeless DM dialog.
        /// </summary>
        public const double DefaultWidthPct = 57;

        /// <summary>
        /// The default height (in screen percentage) for a modal or modeless DM dialog.
        /// </summary>
        public const double DefaultHeightPct = 55;

        /// <summary>
        /// The default dialog icon file path (the BelreVo icon).
        /// </summary>
        public const string DefaultBelreVoIconFilePath = "RalroMex/Common/Images/BelreVo.ico";

        /// <summary>
        /// The fully-qualified action ID for expanding the sidebar.
        /// </summary>
        internal const string ExpandSidebarActionId = "Sidebar.ExpandSidebar";

        /// <summary>
        /// The fully-qualified action ID for restoring the sidebar width to the original size.
        /// </summary>
        internal const string RestoreSidebarWidthActionId = "Sidebar.RestoreSidebarWidth";

        /// <summary>
        /// The name of the expandedWidth field in a sidebar expand action.
        /// </summary>
        internal const string SidebarExpandedWidthPropertyName = "expandedWidth";

        /// <summary>
        /// The name of the unit field in a sidebar expand action.
        /// </summary>
        internal const string SidebarUnitPropertyName = "unit";

        /// <summary>
        /// The featureId of Insert Tombstones entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string InsertTombstonesDialogFeatureId = "InsertTombstones";

        /// <summary>
        /// The featureId of Company Profiles' Company Selector entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string CompanyProfileCompanySelectorDialogFeatureId = "CompanyProfileCompanySelector";

        /// <summary>
        /// The featureId of Strip Profile's Company Selector entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string StripProfilesCompanySelectorDialogFeatureId = "StripProfilesCompanySelector";

        /// <summary>
        /// The featureId of Slide Assisant's Content entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string SlideAssistantContentSelectorDialogFeatureId = "SlideAssistantContentSelector";

        /// <summary>
        /// The featureId of Slide Assiastnt's Create Standard Slides entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string SlideAssistantCreateStandardSlidesDialogFeatureId = "SlideAssistantStandardSlidesSelector";

        /// <summary>
        /// The default width of the Slide Assistant dialog.
        /// </summary>
        internal const double SlideAssistantDefaultWidthPx = 940;

        /// <summary>
        /// The default height of the Slide Assistant dialog.
        /// </summary>
        internal const double SlideAssistantDefaultHeightPx = 510;

        /// <summary>
        /// The web service name of the Slide Assistant web app.
        /// </summary>
        internal const string SlideAssistantWebServiceName = "smart-slide-web-my";

        /// <summary>
        /// The feature ID used to identify the Mercury Chat web apps in BelreVo.OiRemote.Features.FeatureRegistry
        /// </summary>
        public const string MercuryFeatureId = "MercuryChat";

        /// <summary>
        /// The key used to look up the Mercury web service name from the APVs in UCP for Excel.
        /// </summary>
        internal const string MercuryExcelApvKey = "MercuryOfficeSidebar";

        /// <summary>
        /// The key used to look up the Mercury web service name from the APVs in UCP for Powerpoint.
        /// </summary>
        internal const string MercuryPowerPointApvKey = "MercuryPowerPointSidebar";

        /// <summary>
        /// The key used to look up the Mercury web service name from the APVs in UCP for Word.
        /// </summary>
        internal const string MercuryWordApvKey = "MercuryWordSidebar";

        /// <summary>
        /// The feature ID used to identify the SlideCheck web app in BelreVo.OiRemote.Features.FeatureRegistry
        /// </summary>
        internal const string SlideCheckFeatureId = "SlideCheck";

        /// <summary>
        /// The key used to look up the SlideCheck web service name from the APVs in UCP for Powerpoint.
        /// </summary>
        internal const string SlideCheckDevApvKey = "SlideCheckDev";

        /// <summary>
        /// The feature ID used to identify the ModelCheck web app in BelreVo.OiRemote.Features.FeatureRegistry
        /// </summary>
        internal const string ModelCheckFeatureId = "ModelCheck";

        /// <summary>
        /// The key used to look up the ModelCheck web service name from the APVs in UCP for Excel and Powerpoint.
        /// </summary>
        internal const string ModelCheckDevApvKey = "ModelCheck";

        /// <summary>
        /// The fully-qualified action ID for inserting a graph image to the active Excel workbook.
        /// </summary>
        internal const string InsertActiveGraphActionId = "Graph.InsertAGFromCoiEvent";

        /// <summary>
        /// The name of the chart content field in an Insert Active Graph action.
        /// </summary>
        internal const string ChartContentPropertyName = "CHART_CONTENT";

        /// <summary>
        /// The name of the result field in an Insert Active Graph action.
        /// </summary>
        internal const string ResultPropertyName = "RESULT";

        /// <summary>
        /// The feature ID used to identify the Oi Remote Tester web app
        /// </summary>
        internal const string OiRemoteTesterExcelId = "OiRemoteTesterExcel";

        /// <summary>
        /// The feature ID for the Oi Remote Tester web app when running in PowerPoint.
        /// </summary>
        internal const string OiRemoteTesterPowerPointId = "OiRemoteTesterPowerPoint";

        /// <summary>
        /// The title of the Oi Remote Tester web app
        /// </summary>
        internal const string OiRemoteTesterTitle = "Oi Remote Tester";

        /// <summary>
        /// The key used to look up the Oi Remote Tester web service name from the APVs in UCP for Excel and Powerpoint.
        /// </summary>
        internal const string OiRemoteTesterServiceName = "oi-remote-tester-my";

        /// <summary>
        /// The registry path for Oi Remote Tester setting
        /// </summary>
        internal const string OiRemoteTesterRegKeyPath = @"Sidebar\Settings";

        /// <summary>
        /// The registry key name for Oi Remote Tester setting
        /// </summary>
        internal const string OiRemoteTesterRegValueName = @"EnableOiRemoteTester";

        /// <summary>
        /// The registry path for debug mode
        /// </summary>
        internal const string DebugModeRegKeyPath = @"OiRemote\Settings";

        /// <summary>
        /// The registry key name for debug mode
        /// </summary>
        internal const string DebugModeRegValueName = @"EnableDebugMode";

        /// <summary>
        /// The registry path for WebView2
        /// </summary>
        public const string UseWebView2RegKeyPath = @"OiRemote\Settings";

        /// <summary>
        /// The registry key name for WebView2
        /// </summary>
        public const string UseWebView2RegValueName = @"UseWebView2";

        /// <summary>
        /// The featureId of ClientAssist entry in the Platform's FeatureRegistry.registrations.
        /// </summary>
        internal const string ClientAssistFeatureId = "ClientAssist";

        /// <summary>
        /// The key in UCP with the URL of the ClientAssist web app in Excel and Word
        /// </summary>
        internal const string ClientAssistApvKey = "ClientAssistOffice";

        /// <summary>
        /// The feature ID used to identify the Logo Intern web app in BelreVo.OiRemote.Features.FeatureRegistry
        /// </summary>
        public const string LogoInternFeatureId = "LogoIntern";

        /// <summary>
        /// The key used to look up the Logo Intern web service name from the APVs in UCP for Excel.
        /// </summary>
        internal const string LogoInternPowerPointApvKey = "LogoInternSidebar";

        /// <summary>
        /// The feature ID used to identify the Finster web app in BelreVo.OiRemote.Features.FeatureRegistry
        /// </summary>
        public const string FinsterFeatureId = "Finster";

		/// <summary>
        /// The key used to look up the Finster service name from the APVs in UCP for Excel.
        /// </summary>
        internal const string EnableExcelFinsterApvKey = "EnableFinsterExcel";

        /// <summary>
        /// The key used to look up the Finster service name from the APVs in UCP for Powerpoint.
        /// </summary>
        internal const string EnablePowerpointFinsterApvKey = "EnableFinsterPpt";

        /// <summary>
        /// The registry path for WebView2 apps
        /// </summary>
        internal const string WebView2AppsRegKeyPath = @"OiRemote\Settings";

        /// <summary>
        /// The registry key name for WebView2 apps
        /// </summary>
        internal const string WebView2AppsRegValueName = @"WebView2Apps";

        /// <summary>
        /// Action ids for the three refresh scopes, matching the three calls on
        /// IHarmonizedRefreshShim.
        /// </summary>
        public static class HarmonizedRefresh
        {
            /// <summary>
            /// Primitive that exposed Oi Remote to HarmonizedRefresh in web app.
            /// </summary>
            internal const string WorkbookActionId = "HarmonizedRefresh.Workbook";

            /// <summary>
            /// Primitive that exposed Oi Remote to HarmonizedRefresh in web app.
            /// </summary>
            internal const string WorksheetActionId = "HarmonizedRefresh.Worksheet";

            /// <summary>
            /// Primitive that exposed Oi Remote to HarmonizedRefresh in web app.
            /// </summary>
            internal const string SelectionActionId = "HarmonizedRefresh.Selection";
        }
    }
}
