/*
 * Shared constants: the application title, the usage event name, argument strings for the
 * diagnostics tool, the Office registry path and add-in ProgID, Office product names,
 * standalone-Office registry names, and workstation-mode names, brushes and status texts. Most of
 * them are compile-time constants. AppTitleForDisplay and the brushes are static fields instead.
 */
using System.Windows.Media;

namespace ZalleVia
{
    public static class Constants
    {
        public const string AppTitle = "BelreVo Add-in Manager";
        /// <summary>
        /// A mutable static field, so the displayed title can be reassigned at run time while
        /// AppTitle stays a compile-time constant used elsewhere.
        /// </summary>
        public static string AppTitleForDisplay = AppTitle;

        public const string UsageEventName = "ReenableAddin";

        public const string FendemexRegistrySubPath = "FENDEMEX";
        public const string AtlasLogRegistryValue = "AtlasLog";

        /// <summary>
        /// Each string is passed unchanged as Arguments to the diagnostics process in
        /// App.RunDiagnostics. The show-dialog and generate variants are chosen by the menu
        /// according to the upload setting. AppLogging is used by the daily timer, and AutoUpload
        /// by the crash-dump uploader.
        /// </summary>
        public const string SendDiagnosticShowDialogArguments = " -shimmode senddiagnostic showDialog";
        public const string GenerateDiagnosticArguments = " -shimmode generatediagnostic";
        public const string AppLoggingDiagnosticArguments = " -shimmode applogging";
        public const string SendDiagnosticAutoUpload = " -shimmode senddiagnostic -r AutoUpload FENDEMEX_AUTO_UPLOAD_CONFIG.XML";

        public const int ZalleViaHelpAssistPage = 17910;

        // DoNotDisable

        public const string PathToOffice = @"Software\Microsoft\Office";
        /// <summary>
        /// Written as the value name under Outlook's DoNotDisableAddinList, whose path AddinManager
        /// builds from PathToOffice and the Outlook major version.
        /// </summary>
        public const string BelreVoAddinProgID = "BelreVo.OfficeAddin.1";

        public static class WorkstationMode
        {
            public const string WebModeName = "Web Workstation + Office Add-ins";
            public const string DesktopModeName = "Desktop Workstation + Office Add-ins";
            public const string WebModeShortName = "Web Workstation";
            public const string DesktopModeShortName = "Desktop Workstation";
            /// <summary>
            /// Both brushes are created once and shared by every user of these fields.
            /// </summary>
            public static readonly SolidColorBrush DefaultModeTextColorBrush = new SolidColorBrush(Color.FromRgb(1, 62, 117));
            public static readonly SolidColorBrush LockedModeTextColorBrush = Brushes.Firebrick;
        }

        public static class OfficeProductName
        {
            /// <summary>
            /// Used as registry setting names by AddinManager and as the app list of
            /// DefaultReenableStrategy, where skip lists are matched against them ignoring case.
            /// </summary>
            public const string Excel = "Excel";
            public const string Word = "Word";
            public const string PowerPoint = "PowerPoint";
            public const string Outlook = "Outlook";
            public const string OneNote = "OneNote";
        }

        public static class StandaloneOffice
        {
            public const string RegistryKeyName = "OfficeIntegration";
            public const string RegistryValueName = "StandaloneOffice";
            public const string RegistryOverrideValueName = "StandaloneOfficeOverride";
            public const string RegistryValueNotFound = "NOT FOUND";
            public const string ApvKey = "StandaloneOffice";
        }

        public static class WorkstationModeStatusText
        {
            /// <summary>
            /// The &lt;ACTIVE_MODE&gt; and &lt;CONFIGURED_MODE&gt; tokens are kept literally here;
            /// nothing in this class replaces them.
            /// </summary>
            public const string ConfigurationMismatch =
                "BelreVo is configured to run in <ACTIVE_MODE> mode while your BelreVo account is configured for "
                + "<CONFIGURED_MODE> mode. To ensure BelreVo is running in the correct mode, please exit any applications "
                + "shown within the \"Applications running with the active mode:\" section and then restart "
                + "BelreVo Workstation.";

            public const string OverrideMismatchAbleToApply =
                "A Workstation Mode Override of <ACTIVE_MODE> is configured and will supersede the Workstation Mode "
                + "of <CONFIGURED_MODE> that is configured for your BelreVo Account. To use the Workstation Mode that "
                + "is currently configured with your BelreVo Account, the Workstation Mode Override will need to be removed.";

            public const string OverrideMismatchNotAbleToApply =
                "A Workstation Mode Override is configured but has not been applied. Please exit any applications shown "
                + "within the \"Applications running with the active mode:\" section and then restart BelreVo Workstation. "
                + "To continue using the Workstation Mode that is configured with your BelreVo account, the Workstation Mode "
                + "Override will need to be removed.";
        }
    }
}
