using System;
using BelreVo.Utilities.Office.OfficePreferences;
using BelreVo.Utilities.Office;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /*
    We can use reflection to accomplish FDS formula settings persistence because we are using persistSettingImpl, and it
    allows us to persist settings ourselves using the gold standard approach. The FDS Application is not our gold standard but
    the Office Preferences are. If there is a form of reference that we can use to persist FDS preferences without reflection,
    then we should! For simpler reference refer to the BinaryUserSettingsElementViewModel as this approach could
    be the preferred way of persisting the settings later on.
    */
    public class FdsFormulaSettingsElementViewModel<T> : SettingElementViewModel<T>
    {
        public FdsFormulaSettingsElementViewModel(string content, string section, string settingName, T defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
        : base(content, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
        }

        /// <summary>
        /// Missing properties are skipped without any error and still report success; a type
        /// mismatch in SetValue throws out of this method.
        /// </summary>
        protected override bool persistSettingImpl()
        {
            typeof (FdsFormulaSettings).GetProperty(SettingName)?.SetValue(null, CurrentValue);

            return true;
        }

        protected override T initializeSettingImpl()
        {
            try
            {
                // A static property on FdsFormulaSettings named by SettingName. If the property is
                // missing the result is null, which casts to null for reference types and throws
                // for value types, so the catch path applies.
                return (T) typeof (FdsFormulaSettings).GetProperty(SettingName)?.GetValue(null);
            }
            catch (Exception e)
            {
                try
                {
                    OfficeLogger.Error("Unable to initialize setting implementation for " + SettingName + " " + GetDescriptiveSettingName(SettingName), e);
                    IsSettingEnabled = false;
                    ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error("Unable to initialize setting implementation or disable invalid setting", ex);
                }
                
                // The setting is disabled and returns default(T) so that one bad setting does not
                // break the dialog.
                return default(T);
            }
        }

        protected override void OnDispose()
        {
            base.OnDispose();
        }

        private string GetDescriptiveSettingName(string SettingName)
        {
            string settingName = "";
            string tableType = "";
            switch (SettingName)
            {
                case "ShowLabelOptions":
                    settingName = Properties.Resources.SettingsManagerDialog_ShowLabels;
                    tableType = Properties.Resources.CydaDex;
                    break;
                case "NaTypeText":
                    settingName = Properties.Resources.SettingsManagerDialog_WhenDataIsntAvailableShow;
                    tableType = Properties.Resources.CydaDex;
                    break;
                case "CurrencyCode":
                    settingName = Properties.Resources.SettingsManagerDialog_IsoCurrencyToUse;
                    tableType = Properties.Resources.CydaDex;
                    break;
                default:
                    return "";
            }
            // Underscores are stripped from the label text, for example "_Show" becomes "Show".
            return $"(Displayed as: '{settingName.Replace("_", "")}' in {tableType} settings)";
        }
    }
}
