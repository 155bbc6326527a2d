/*
 * Declares the sidebar's user settings as static setting objects, each bound to a value name, a
 * default and a store. SidebarSettings holds the general and per-application ones and turns the
 * language setting into a CultureInfo that it also hands to Resources; the Outlook and PowerPoint
 * classes hold their own settings and reuse that culture.
 */
using System.Globalization;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The user's settings of the sidebar (the settings dialog writes them). Those of the insert
    /// and preview are kept per application, read from the general path when the application has
    /// none.
    /// </summary>
    public static class SidebarSettings
    {
        /// <summary>
        /// Settings marked with this go to the application-specific registry store; those without
        /// it take the general store, the constructors' default.
        /// </summary>
        private const SettingStoreType PerApplication = SettingStoreType.ApplicationSpecificRegistryStore;

        /// <summary>
        /// In the general store, so every Office application reads the same language.
        /// </summary>
        public static readonly EnumSetting<LanguageType> LanguageSetting = new EnumSetting<LanguageType>("Language", LanguageType.en);
        /// <summary>
        /// Unset or unreadable text reads as ModeType.EqFds; a new value is written to the
        /// application's store.
        /// </summary>
        public static readonly EnumSetting<ModeType> Mode = new EnumSetting<ModeType>("Mode", ModeType.EqFds, PerApplication);
        public static readonly EnumSetting<DataNAType> DataNA = new EnumSetting<DataNAType>("DataNA", DataNAType.NA, PerApplication);
        public static readonly StringSetting DataNACustomString = new StringSetting("DataNACustomString", "", PerApplication);
        public static readonly EnumSetting<DataPreviewType> DataPreview = new EnumSetting<DataPreviewType>("DataPreview", DataPreviewType.True, PerApplication);
        public static readonly EnumSetting<PowerPointDataPreviewType> PowerPointDataPreview = new EnumSetting<PowerPointDataPreviewType>("PowerPointDataPreview", PowerPointDataPreviewType.True, PerApplication);
        public static readonly EnumSetting<DateFormatType> DateFormat = new EnumSetting<DateFormatType>("DateFormat", DateFormatType.MMDDYYYY, PerApplication);
        public static readonly BoolSetting DecimalFormat = new BoolSetting("DecimalFormat", true, PerApplication);
        public static readonly EnumSetting<ListViewType> ListSyntaxView = new EnumSetting<ListViewType>("ListSyntaxView", ListViewType.NameDescriptionSyntax, PerApplication);
        public static readonly EnumSetting<TopFormulaType> TopFormulaGroup = new EnumSetting<TopFormulaType>("TopFormulaGroup", TopFormulaType.CustomFormulas, PerApplication);
        public static readonly BoolSetting VerticalLayout = new BoolSetting("VerticalLayout", false, PerApplication);
        public static readonly BoolSetting OutputDates = new BoolSetting("OutputDates", true, PerApplication);
        public static readonly BoolSetting OutputCompanyNames = new BoolSetting("OutputCompanyNames", true, PerApplication);
        public static readonly BoolSetting OutputItemDescriptions = new BoolSetting("OutputItemDescriptions", true, PerApplication);
        public static readonly StringSetting FormatString = new StringSetting("FormatString", "", PerApplication);
        /// <summary>
        /// Private and in the general store; ShowHelpTab reads and writes it through Value, so
        /// setting it can raise SettingChanged.
        /// </summary>
        private static readonly BoolSetting _showHelpTab = new BoolSetting("ShowHelpTab", true);

        /// <summary>
        /// Filled by the first read of Language or by UseLanguageFromSettings; after that, a change
        /// to LanguageSetting does not reach it until UseLanguageFromSettings runs again.
        /// </summary>
        private static CultureInfo _language;

        public static bool ShowHelpTab
        {
            get => _showHelpTab.Value;
            set => _showHelpTab.Value = value;
        }

        /// <summary>
        /// The language the sidebar shows: the language setting as it was when the sidebar
        /// started (UseLanguageFromSettings); a changed setting takes effect at the next start.
        /// </summary>
        public static CultureInfo Language => _language ?? (_language = new CultureInfo(LanguageSetting.Value.ToString()));

        /// <summary>
        /// Replaces any culture Language already cached, so the two stay in step; with the default
        /// en the culture is "en".
        /// </summary>
        public static void UseLanguageFromSettings()
        {
            _language = new CultureInfo(LanguageSetting.Value.ToString());
            // Resources passes this Culture to every string lookup, so its strings follow the
            // chosen language.
            Properties.Resources.Culture = _language;
        }
    }

    /// <summary>
    /// The settings of the Outlook sidebar.
    /// </summary>
    public static class OutlookSidebarSettings
    {
        /// <summary>
        /// All of these use the general store; the Outlook prefix keeps their value names apart
        /// from the other sidebar settings.
        /// </summary>
        public static readonly EnumSetting<OnStartupType> OnStartup = new EnumSetting<OnStartupType>("OutlookOnStartup", OnStartupType.Last);
        public static readonly StringSetting CustomSyvarelLink = new StringSetting("OutlookCustomSyvarelLink", "");
        public static readonly StringSetting LastSyvarelLink = new StringSetting("OutlookLastSyvarelLink", "");
        /// <summary>
        /// 15 whenever the store holds no readable number.
        /// </summary>
        public static readonly IntSetting ReminderInMinutes = new IntSetting("OutlookReminderInMinutes", 15);
        public static readonly EnumSetting<ParsingModeType> ParsingMode = new EnumSetting<ParsingModeType>("OutlookParsingMode", ParsingModeType.Manual);
        public static readonly EnumSetting<OutlookAppointmentBusyStatus> BusyStatus = new EnumSetting<OutlookAppointmentBusyStatus>("OutlookBusyStatus", OutlookAppointmentBusyStatus.Busy);
        public static readonly BoolSetting NotificationIcon = new BoolSetting("OutlookNotificationIcon", true);
        public static readonly BoolSetting ForceSidebarInAppointments = new BoolSetting("OutlookForceSidebarInAppointments", false);

        /// <summary>
        /// The very object SidebarSettings.Language returns, cached and replaced along with it.
        /// </summary>
        public static CultureInfo Language => SidebarSettings.Language;
    }

    /// <summary>
    /// The settings of the PowerPoint sidebar.
    /// </summary>
    public static class PowerPointSidebarSettings
    {
        /// <summary>
        /// The colour (ARGB) that marks the object the selector points at.
        /// </summary>
        public static readonly IntSetting SelectorHighlightColor = new IntSetting("SelectorHighlightColor", Globals.UI.FDSMediumBlue.ToArgb());
    }
}
