/*
 * Exposes application settings as typed properties over an injected IStringSettingsStorage. Each
 * getter reads a string by key with a default, and each setter writes the value back; booleans are
 * stored as invariant-culture True/False text, which bool.TryParse reads back. Most setters then
 * raise PropertyChanged with the property's name for data binding, though some write without
 * notifying. Storage keys do not always match property names, so renaming a property keeps its
 * stored value, while changing a key string loses it. LastOpenedLocalFilesString alone bypasses
 * the storage and uses a per-user registry value.
 */
using System.ComponentModel;
using System.Globalization;
using SDMUtilities.Models;

namespace SDMUtilities.Utilities
{
    /// <summary>
    ///     Every getter reads from the settings storage and every setter writes to it directly.
    ///     There is no explicit way of "saving" the settings.
    /// </summary>
    public class XLinkSettings : INotifyPropertyChanged
    {
        public const string HomePageName = "Home Page";
        /// <summary>
        /// The class keeps no local copy of any value; each property access is a storage call.
        /// </summary>
        protected readonly IStringSettingsStorage XLinkSettingStorage;

        public XLinkSettings(IStringSettingsStorage xLinkSettingStorage)
        {
            XLinkSettingStorage = xLinkSettingStorage;
        }

        public bool AttemptNumeric
        {
            get { return false; }
            set
            {
                XLinkSettingStorage.SetSetting("AttemptNumeric", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("AttemptNumeric");
            }
        }

        /// <summary>
        /// XL + Negative Export
        /// </summary>
        public bool ExportNegative
        {
            get
            {
                // A missing entry yields "True", so negative export is on by default; text that
                // fails to parse falls back to false.
                var value = XLinkSettingStorage.GetSetting("ExportNegative", "True");
                return SafeConvertToBoolean(value);
            }
            set
            {
                XLinkSettingStorage.SetSetting("ExportNegative", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ExportNegative");
            }
        }

        public bool LinkTableText
        {
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("LinkTableText", "False")); }
            set
            {
                XLinkSettingStorage.SetSetting("LinkTableText", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("LinkTableText");
            }
        }

        public bool ShouldSearchTableWithKeywords
        {
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldSearchTableWithKeywords", "False")); }
            set
            {
                // The usage event is logged on every set, even when the value does not change, and
                // before the new value is stored.
                UsageLogger.Log(SdmUsageEvent.ToggleTableKeywords);
                XLinkSettingStorage.SetSetting("ShouldSearchTableWithKeywords", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldSearchTableWithKeywords");
            }
        }

        public bool ShouldOnlySearchTableWithTwoOrMoreRows
        {
            // Both the missing-key default and the parse fallback are true here, so only a stored
            // False turns this off.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldOnlySearchTableWithTwoOrMoreRows", "True"), true); }
            set
            {
                XLinkSettingStorage.SetSetting("ShouldOnlySearchTableWithTwoOrMoreRows", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldOnlySearchTableWithTwoOrMoreRows");
            }
        }

        public string CustomHomepageAddress
        {
            // Stored under the key HomePage; when unset, it returns the HomePageName placeholder.
            get { return XLinkSettingStorage.GetSetting("HomePage", HomePageName); }
            set
            {
                XLinkSettingStorage.SetSetting("HomePage", value);
                OnPropertyChanged("CustomHomepageAddress");
            }
        }

        /// <summary>
        /// Computed, with no storage of its own: while ShouldUseBelreVoDefaultSdmHomepage is on
        /// (its default), this is always HomePageName. No PropertyChanged is raised for it when
        /// either input changes.
        /// </summary>
        public string HomepageAddress { get { return ShouldUseBelreVoDefaultSdmHomepage ? HomePageName : CustomHomepageAddress; } }

        public bool ShouldExportContextLinkAsCommentAndLink
        {
            // A missing key reads as true, but text that fails to parse reads as false, because
            // the fallback differs from the stored default.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldExportContextLinkAsCommentAndLink", "True"), false); }
            set
            {
                XLinkSettingStorage.SetSetting("ShouldExportContextLinkAsCommentAndLink", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldExportContextLinkAsCommentAndLink");
            }
        }

        public bool ShouldExportContextLinkWithPageInfo
        {
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldExportContextLinkWithPageInfo", "True"), false); }
            set
            {
                XLinkSettingStorage.SetSetting("ShouldExportContextLinkWithPageInfo", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldExportContextLinkWithPageInfo");
            }
        }

        /// <summary>
        /// Default value: false.
        /// </summary>
        public bool ShouldExportCommentWithPageInfo
        {
            // Both the missing-key default and the parse fallback are false.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldExportCommentWithPageInfo", "False")); }
            set
            {
                XLinkSettingStorage.SetSetting("ShouldExportCommentWithPageInfo", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldExportCommentWithPageInfo");
            }
        }

        /// <summary>
        /// Default value: True.
        /// </summary>

        public bool ShouldShowExportContextLinkAsCommentWarning
        {
            // A missing key reads as true; unparsable text reads as false.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldShowExportContextLinkAsCommentWarning", "True")); }
            set
            {
                XLinkSettingStorage.SetSetting("ShouldShowExportContextLinkAsCommentWarning", value.ToString(CultureInfo.InvariantCulture));
                OnPropertyChanged("ShouldShowExportContextLinkAsCommentWarning");
            }
        }

        public string LastOpenedLocalFilesString
        {
            // Read from and written to the current user's registry key rather than the injected
            // storage; an absent value reads as an empty string.
            get { return SettingsWrapper.Registry.GetStringValue("HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\SourceDocumentManager", "LastOpenedLocalFilesString", string.Empty); }
            set { SettingsWrapper.Registry.SetStringValue("HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\SourceDocumentManager", "LastOpenedLocalFilesString", value); }
        }

        public string FavoriteSitesString
        {
            get { return XLinkSettingStorage.GetSetting("FavoriteSitesString", ""); }
            // Written without raising PropertyChanged, unlike most setters.
            set { XLinkSettingStorage.SetSetting("FavoriteSitesString", value); }
        }

        public bool ShouldUseBelreVoDefaultSdmHomepage
        {
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ShouldUseBelreVoDefaultSdmHomepage", "True"), false); }
            set { XLinkSettingStorage.SetSetting("ShouldUseBelreVoDefaultSdmHomepage", value.ToString(CultureInfo.InvariantCulture)); }
        }

        /// <summary>
        /// Whether to replace existing cell content  on export.
        /// </summary>
        public bool ShouldAlwaysReplaceCellContent
        {
            // The storage key is ReplaceTargetOnExport, not the property name.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("ReplaceTargetOnExport", "False"), false); }
            set { XLinkSettingStorage.SetSetting("ReplaceTargetOnExport", value.ToString(CultureInfo.InvariantCulture)); }
        }

        /// <summary>
        /// Whether to move (i.e. advance) cursor after export.
        /// </summary>
        public bool ShouldAdvanceCursor
        {
            // The storage key is MoveDownXL; a missing key reads as true.
            get { return SafeConvertToBoolean(XLinkSettingStorage.GetSetting("MoveDownXL", "True"), false); }
            set { XLinkSettingStorage.SetSetting("MoveDownXL", value.ToString(CultureInfo.InvariantCulture)); }
        }

        public string LaunchFilingsPath
        {
            // Read-only here; the default ends in an empty identifier= query parameter.
            get { return XLinkSettingStorage.GetSetting("LaunchFilingsPath", "Filings 2?action=set_identifier&identifier="); }
        }

        public string LaunchInvestmentResearchPath
        {
            get { return XLinkSettingStorage.GetSetting("LaunchInvestmentResearchPath", "Investment Research 2.0?action=set_identifier&identifier="); }
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string property)
        {
            // Nothing is raised when no handler is attached.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }

        #endregion

        #region helper Methods

        protected bool SafeConvertToBoolean(string value, bool defaultValue = false)
        {
            bool retValue;
            // The default is used only when parsing fails: null, empty, or any text other than
            // true or false (ignoring case and surrounding whitespace), e.g. "yes", gives
            // defaultValue.
            return bool.TryParse(value, out retValue) ? retValue : defaultValue;
        }

        #endregion
    }
}
