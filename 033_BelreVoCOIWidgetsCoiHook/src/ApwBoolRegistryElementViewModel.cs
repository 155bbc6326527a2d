using System;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// A view model base class for binary registry elements.
    /// It represents a <see langword="string"/> registry type, which contains 
    /// a string representation of a <see langword="boolean"/>.
    /// </summary>
    public class ApwBoolRegistryElementViewModel : RegistryElementViewModel<bool>
    {
        #region ctor

        /// <summary>Initializes a new instance of the <see cref="ApwBoolRegistryElementViewModel"/> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        public ApwBoolRegistryElementViewModel(string content, string registryPath, bool defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
            : base(content, registryPath, "_value", defaultValue, events, toolTip, isSettingEnabled)
        {
        }

        #endregion

        #region method impl

        /// <summary>Calls the concrete initialize setting logic.</summary>
        protected override bool initializeSettingImpl()
        {
            try
            {
                // Convert.ToBoolean accepts "True"/"False" in any letter case with surrounding
                // white space; any other text, including an empty string, throws and lands in the
                // catch below, and a null string yields false.
                return Convert.ToBoolean(RegistryHelper.GetRegistryStringSetting(RegistryPath, SettingName));
            }
            catch (Exception e)
            {
                // A value that cannot be read disables the checkbox and swaps its tooltip for the
                // load error, so the user cannot save over a setting whose real state is unknown.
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
                // Written as the literal text "True" or "False" so the value round-trips through
                // Convert.ToBoolean in initializeSettingImpl.
                return RegistryHelper.SetRegistryStringSetting(RegistryPath, SettingName, (CurrentValue ? "True" : "False"));
            }
            catch (Exception e)
            {
                // Returning false sets SuccessfullyPersistedSettings on the saving event args,
                // which reports the failure to the dialog.
                Log.Error("Unable to persist registry key.", e);
                return false;
            }
        }
        #endregion
    }
}
