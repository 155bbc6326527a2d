using System;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// A view model base class for binary registry elements.
    /// </summary>
    public class BinaryRegistryElement : RegistryElementViewModel<bool>
    {
        #region ctor

        /// <summary>Initializes a new instance of the <see cref="BinaryRegistryElement"/> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="settingName">Setting name. This will be used to determine the setting in the list of settings.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        /// <param name="suppressSave">The setting is written only when the dialog raises Saved, never on a change; every element here does so.</param>
        public BinaryRegistryElement(string content, string registryPath, string settingName, bool defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true, bool suppressSave = false)
            : base(content, registryPath, settingName, defaultValue, events, toolTip, isSettingEnabled)
        { }

        #endregion

        #region method impl

        /// <summary>Calls the concrete initialize setting logic.</summary>
        protected override bool initializeSettingImpl()
        {
            try
            {
                // DefaultValue is handed to the helper as the fallback when the stored value is
                // missing or unreadable.
                return RegistryHelper.GetRegistryBoolSetting(RegistryPath, SettingName, DefaultValue);
            }
            catch (Exception e)
            {
                // On failure the element is disabled and shows the load-error tooltip, so no save
                // goes back to a value that could not be read.
                Log.Error("Unable to initialize registry key.", e);
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                // The returned false becomes both CurrentValue and OriginalValue, so the disabled
                // element never reports a pending change.
                return false;
            }
        }

        /// <summary>Calls the concrete persist setting logic.</summary>
        protected override bool persistSettingImpl()
        {
            try
            {
                // Called only when hasChangedImpl reports a difference, so unchanged settings are
                // never rewritten.
                return RegistryHelper.SetRegistryBoolSetting(RegistryPath, SettingName, CurrentValue);
            }
            catch (Exception e)
            {
                Log.Error("Unable to persist registry key.", e);
                return false;
            }
        }
        #endregion
    }
}
