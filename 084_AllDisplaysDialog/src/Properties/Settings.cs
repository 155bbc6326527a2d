namespace AllDisplaysDialog.Properties
{
    using System.Configuration;

    /// <summary>
    /// The dialog's user settings, kept for the user between sessions.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// Whether displays added from the dialog open outside the application; inside by default.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool OpenDisplaysOutsideBelrevo
        {
            get { return (bool)this[nameof(OpenDisplaysOutsideBelrevo)]; }
            set { this[nameof(OpenDisplaysOutsideBelrevo)] = value; }
        }
    }
}
