/*
 * Boolean setting that parses the string returned by the base class's TryInitializeSetting. It
 * also builds a JSON body from the current value in getRequestBody.
 */
using System.Globalization;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    internal class BinaryUserSettingsElementViewModel : UserSettingsElementViewModel<bool>
    {
        public BinaryUserSettingsElementViewModel(string content, string section, string settingName, bool defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true) :
            base(content, section, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
        }

        protected override bool initializeSettingImpl()
        {
            string value;
            if (TryInitializeSetting(out value))
            {
                // An empty string is logged and falls through to the default. A null value goes on
                // to int.TryParse, which fails, so it also ends at the default.
                if (value == string.Empty)
                {
                    Log.Warn(string.Format("Setting value is invalid for a binary setting, key: {0}, value: {1}", SettingName, value));
                }
                else
                {
                    if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var valueAsInt))
                    {
                        // Only exactly 1 is true; 0, 2 or -1 all give false. The Atlas variant, by
                        // contrast, accepts any nonzero value.
                        return valueAsInt == 1;
                    }

                    Log.Warn(string.Format("Unable to parse setting from UserSettings service, key: {0}, value: {1}", SettingName, value));
                }
            }

            return DefaultValue;
        }

        protected override string getRequestBody()
        {
            // Doubled braces are literal, so a setting named Foo set to true yields {"Foo" : 1}.
            return string.Format(CultureInfo.InvariantCulture, "{{\"{0}\" : {1}}}", SettingName, CurrentValue ? 1 : 0);
        }
    }
}
