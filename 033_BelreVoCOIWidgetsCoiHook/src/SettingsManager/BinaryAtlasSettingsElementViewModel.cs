/*
 * Boolean setting read from and written to Atlas settings as an integer string. It falls back to
 * the default whenever the client is missing, the read throws, or the value is empty or not an
 * integer.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Globalization;
using System.Linq;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    internal class BinaryAtlasSettingsElementViewModel : AtlasSettingsElementViewModel<bool>
    {
        public BinaryAtlasSettingsElementViewModel(string content, string settingPath, string settingName, bool defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true) 
               : base(content, settingPath, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
        }

        protected override bool initializeSettingImpl()
        {
            // A null shared client means creating the client failed, so the default is used
            // without any read attempt.
            if (_settingsClient == null) return DefaultValue;

            string value = null;

            try
            {
                value = _settingsClient.GetValue(_settingPath,SettingName);
            }
            catch (Exception e)
            {
                Log.Error("Unable to get value for AtlasSetting :" + e?.ToString());
                return DefaultValue;
            }

            // A null value lands here as well as an empty one; it is only logged before the
            // default is returned.
            if (string.IsNullOrEmpty(value))
            {
                Log.Warn("Setting value is invalid for a binary setting, key: " + _settingPath + "/" + SettingName + ", value: \"" + value + "\". Defaulting to " + DefaultValue);
            }
            else
            {
                if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var valueAsInt))
                {
                    // Any nonzero integer counts as true: "0" gives false, while "1" or "-3" give
                    // true.
                    return valueAsInt != 0;
                }

                Log.Warn("Unable to parse setting from AtlasSettings, key: " + _settingPath + "/" + SettingName + ", value: \"" + value + "\". Defaulting to " + DefaultValue);
            }
            return DefaultValue;
        }

        protected override bool persistSettingImpl()
        {
            try
            {
                // Writes "1" or "0". With no client the call is skipped and success is still
                // reported.
                _settingsClient?.SetValue(_settingPath,SettingName,CurrentValue ? "1" : "0");
                return true;
            }
            catch (Exception e)
            {
                Log.Error("Unable to persist setting to AtlasSettings, key: " + _settingPath + "/" + SettingName, e);
                return false;
            }
        }
    }
}
