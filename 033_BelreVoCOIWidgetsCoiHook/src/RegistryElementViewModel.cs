using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// Abstract base class for a setting element stored in the registry.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public abstract class RegistryElementViewModel<T> : SettingElementViewModel<T>
    {
        #region ctor

        /// <summary>Initializes a new instance of the <see cref="RegistryElementViewModel{T}" /> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="settingName">Setting name. This will be used to determine the setting in the list of settings.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        protected RegistryElementViewModel(string content, string registryPath, string settingName, T defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
            : base(content, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
            // Paired with SettingName to address the value; every read and write in the derived
            // classes uses this pair.
            RegistryPath = registryPath;
        }

        /// <summary>Gets the registry path.</summary>
        public string RegistryPath { get; private set; }
        #endregion

        #region method impl

        /// <summary>
        /// Initializes the setting if it exists in the registry.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        protected override void InitializeSetting(object sender, EventArgs e)
        {
            try
            {
                // A missing value leaves CurrentValue and OriginalValue at DefaultValue from the
                // constructor, so the element shows the default and reports no change until
                // edited.
                if (!RegistryHelper.RegistrySettingExists(RegistryPath, SettingName))
                {
                    return;
                }

                base.InitializeSetting(sender, e);
            }
            catch (Exception exception)
            {
                // Errors while checking for the key disable the element just as read errors in
                // initializeSettingImpl do.
                Log.Error("Unable to read registry key.", exception);
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
            }
        }
        #endregion
    }
}
