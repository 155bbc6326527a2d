/*
 * Base class for settings stored through an Atlas settings client. It adds the setting path that
 * derived classes pass along with the setting name when they read or write.
 */
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;
using System;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public abstract class AtlasSettingsElementViewModel<T> : SettingElementViewModel<T>
    {
        readonly protected string _settingPath;
        /// <summary>
        /// Static in a generic class, so one client is shared by all instances with the same T.
        /// Each constructor retries creation while the field is still null, and a failure disables
        /// only the instance that tried.
        /// </summary>
        protected static SettingsClient _settingsClient;
        protected AtlasSettingsElementViewModel(string content, string settingPath, string settingName, T defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true) : base(content, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
            _settingPath = settingPath;
            if (_settingsClient == null)
            {
                try
                {
                    _settingsClient = new SettingsClient();
                }
                catch (Exception e)
                {
                    IsSettingEnabled = false;
                    ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                    OfficeLogger.Error("Unable to connect to AtlasSettings", e);
                }
            }
        }
    }
}
