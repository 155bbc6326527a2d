using System;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// A view model base class for binary registry elements.
    /// It represents a <see langword="string"/> registry type, 
    /// which contains the same content as its parent registry path,
    /// i.e. "specific exe path" and "https" protocol.
    /// </summary>
    public class ApwStringRegistryElementViewModel : ApwBoolRegistryElementViewModel
    {
        #region ctor

        /// <summary>
        /// The value this option writes; the checkbox reads as checked when the registry already
        /// holds exactly this string.
        /// </summary>
        protected string RegistryValue;

        /// <summary>Initializes a new instance of the <see cref="ApwStringRegistryElementViewModel"/> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="registryValue">The current value of the setting.</param>
        /// <param name="defaultValue">The default value of this setting.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="toolTip">The checkbox tooltip.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        public ApwStringRegistryElementViewModel(string content, string registryPath, string registryValue, bool defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
            : base(content, registryPath, defaultValue, events, toolTip, isSettingEnabled)
        {
            RegistryValue = registryValue;
        }

        #endregion

        #region method impl

        /// <summary>Calls the concrete initialize setting logic.</summary>
        protected override bool initializeSettingImpl()
        {
            try
            {
                var registrySetting =
                    RegistryHelper.GetRegistryStringSetting(RegistryPath, SettingName);

                // An ordinal, case-sensitive string comparison; a null registry value matches only
                // a null RegistryValue.
                return RegistryValue == registrySetting;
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
                // Unchecking writes nothing; clearing the value is left to whichever sibling
                // option gets checked, since all share one registry path and name.
                if (!CurrentValue)
                {
                    return true;
                }

                return RegistryHelper.SetRegistryStringSetting(RegistryPath, SettingName, RegistryValue);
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
