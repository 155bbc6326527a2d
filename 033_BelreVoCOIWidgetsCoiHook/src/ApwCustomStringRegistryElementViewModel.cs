using System;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// A view model base class for binary registry elements.
    /// It represents a <see langword="string"/> registry type, 
    /// which is used for custom url settings.
    /// </summary>
    public class ApwCustomStringRegistryElementViewModel : ApwStringRegistryElementViewModel
    {
        #region fields

        private readonly string _secondaryRegistryPath;
        private string _originalRegistryValue;

        #endregion

        #region ctor

        /// <summary>Initializes a new instance of the <see cref="ApwCustomStringRegistryElementViewModel"/> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="secondaryRegistryPath">The secondary registry path.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        public ApwCustomStringRegistryElementViewModel(string content, string registryPath, string secondaryRegistryPath, bool defaultValue
            , SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
        : base(content, registryPath, string.Empty, defaultValue, events, toolTip, isSettingEnabled)
        {
            // "_null" is the placeholder meaning no custom text; both the edited and the original
            // value start from it, so an untouched element reports no change.
            _secondaryRegistryPath = secondaryRegistryPath;
            CustomTextValue = _originalRegistryValue = "_null";
        }

        /// <summary>The custom text value.</summary>
        public string CustomTextValue
        {
            get { return RegistryValue; }
            set
            {
                RegistryValue = value;
                OnPropertyChanged("CustomTextValue");
            }
        }
        #endregion

        #region method impl

        /// <summary>Calls the concrete initialize setting logic.</summary>
        protected override bool initializeSettingImpl()
        {
            try
            {
                // The secondary path holds the last custom text even while the primary path points
                // elsewhere, which lets the text box be refilled when the option is off.
                string registrySetting = RegistryHelper.GetRegistryStringSetting(_secondaryRegistryPath, SettingName);

                // An empty registry string is mapped to the "_null" placeholder so it compares
                // equal to the constructor's starting value.
                CustomTextValue = (registrySetting == string.Empty) ? "_null" : registrySetting;
                // Snapshot of the loaded text; hasChangedImpl compares against it to detect edits
                // to the text alone.
                _originalRegistryValue = CustomTextValue;

                string currentSetting =
                    RegistryHelper.GetRegistryStringSetting(RegistryPath, SettingName);

                // The checkbox is on only when real custom text exists and the primary path
                // currently holds that same text; a "_null" placeholder never counts as checked.
                return CustomTextValue != "_null" && CustomTextValue == currentSetting;
            }
            catch (Exception e)
            {
                Log.Error("Unable to initialize registry key.", e);
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;

                return false;
            }
        }

        /// <summary>Calls the concrete persist setting logic.</summary>
        protected override bool persistSettingImpl()
        {
            try
            {
                // An unchecked option writes nothing, so the primary path keeps whatever value
                // another option in the group set.
                if (!CurrentValue)
                {
                    return true;
                }

                // The primary path is written first; the && skips the secondary write if that
                // fails, so the secondary never gets ahead of the primary.
                return RegistryHelper.SetRegistryStringSetting(RegistryPath, SettingName, CustomTextValue) &&
                       RegistryHelper.SetRegistryStringSetting(_secondaryRegistryPath, SettingName, CustomTextValue);
            }
            catch (Exception e)
            {
                Log.Error("Unable to persist registry key.", e);
                return false;
            }
        }

        /// <summary>
        /// Determines whether registry element value has changed.
        /// </summary>
        /// <returns>
        /// <c>true</c> if the current (text) value differs from the original value; otherwise, <c>false</c>.
        /// </returns>
        protected override bool hasChangedImpl()
        {
            // A text edit counts as a change even when the checkbox state is the same, so Save
            // persists it and Cancel warns about it.
            return base.hasChangedImpl() || string.Compare(CustomTextValue, _originalRegistryValue, StringComparison.InvariantCulture) != 0;
        }
        #endregion
    }
}
