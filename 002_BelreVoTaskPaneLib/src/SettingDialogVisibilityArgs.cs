using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The sidebar settings dialog was shown (Visible) or closed.
    /// </summary>
    public class SettingDialogVisibilityArgs : EventArgs
    {
        public SettingDialogVisibilityArgs(ISettingsDialog settingsDialog, bool visible)
        {
            SettingsDialog = settingsDialog;
            Visible = visible;
        }

        public ISettingsDialog SettingsDialog { get; }
        public bool Visible { get; }
    }
}
