using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// A registry element containing a ComboBox with 3 options.
    /// </summary>
    public class TernaryRegistryElement : RegistryElementViewModel<TernaryElementSettings>
    {
        private readonly Dictionary<TernaryElementSettings, int> _registryValueMappingDictionary;

        /// <summary>
        /// Gets a text for a default option in the ComboBox.
        /// </summary>
        public string Default { get; private set; }

        /// <summary>
        /// Gets a text for the first option in the ComboBox.
        /// </summary>
        public string Option1 { get; private set; }

        /// <summary>
        /// Gets a text for the second option in the ComboBox.
        /// </summary>
        public string Option2 { get; private set; }

        /// <summary>Initializes a new instance of the <see cref="TernaryRegistryElement" /> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="registryPath">The registry path.</param>
        /// <param name="settingName">Setting name. This will be used to determine the setting in the list of settings.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="registryMapping">A mapping of the values in the combobox to the registry values.</param>
        /// <param name="defaultOptionContent">A text for the default option in the ComboBox.</param>
        /// <param name="option1Content">A text for the first option in the ComboBox.</param>
        /// <param name="option2Content">A text for the second option in the ComboBox.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        /// <param name="suppressSave">The setting is written only when the dialog raises Saved, never on a change; every element here does so.</param>
        public TernaryRegistryElement(string content, string registryPath, string settingName, SettingEvents events,
            IDictionary<TernaryElementSettings, int> registryMapping,
            string defaultOptionContent = null, string option1Content = null, string option2Content = null, bool isSettingEnabled = true, bool suppressSave = false)
            : base(content, registryPath, settingName, TernaryElementSettings.Default, events, null, isSettingEnabled)
        {
            // The mapping is copied so later changes to the caller's dictionary cannot shift the
            // registry values.
            _registryValueMappingDictionary = new Dictionary<TernaryElementSettings, int>(registryMapping);
            Default = defaultOptionContent;
            Option1 = option1Content;
            Option2 = option2Content;
        }

        /// <summary>
        /// Calls the concrete initialize setting logic.
        /// </summary>
        /// <returns>TernaryElementSettings value corresponding to the setting from the Registry.</returns>
        protected override TernaryElementSettings initializeSettingImpl()
        {
            try
            {
                // The integer read from the registry must appear as a value in the mapping.
                int registryValue = RegistryHelper.GetRegistryIntSetting(RegistryPath, SettingName);
                // First throws when no mapping entry has the stored integer; the catch then
                // disables the element, so unknown registry values are never shown as a valid
                // choice.
                var optionSelection = _registryValueMappingDictionary.First(keyValuePair => registryValue == keyValuePair.Value);
                return optionSelection.Key;
            }
            catch (Exception e)
            {
                Log.Error("Unable to initialize registry key.", e);
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                // The fallback equals DefaultValue, so the disabled element reports no pending
                // change.
                return TernaryElementSettings.Default;
            }
        }

        /// <summary>
        /// Calls the concrete persist setting logic.
        /// </summary>
        /// <returns>Returns <c>true</c> if succeeded, <c>false</c> otherwise.</returns>
        protected override bool persistSettingImpl()
        {
            try
            {
                // The indexer throws KeyNotFoundException when the current option has no mapping
                // entry; the catch reports that as a failed save.
                return RegistryHelper.SetRegistryIntSetting(RegistryPath, SettingName,
                    _registryValueMappingDictionary[CurrentValue]);
            }
            catch (Exception e)
            {
                Log.Error("Unable to persist registry key.", e);
                return false;
            }
        }
    }
}
