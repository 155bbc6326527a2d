using Microsoft.Win32;
using EvtaTra.UIControls.VBCompatibleControls;

namespace EvtaTra
{
    /// <summary>
    /// A modal dialog of the Visual Basic add-ins that keeps its own settings (the choices it shows
    /// again next time) in the registry, under HKCU\SettingsKey.
    /// </summary>
    public class DMModalWindow : CompatibleWindow
    {
        public DMModalWindow() : this(System.IntPtr.Zero)
        {
        }

        public DMModalWindow(System.IntPtr parentWindowHandle) : base(parentWindowHandle)
        {
        }

        /// <summary>The dialog's registry key: one per dialog class.</summary>
        public virtual string SettingsKey => @"Software\BelreVo\RalroMex\Dialogs\" + GetType().Name;

        /// <summary>Stores a setting of the dialog under vKey (a SettingsKey).</summary>
        public void SaveSetting(string vKey, string vName, object vValue)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(vKey))
            {
                key.SetValue(vName, vValue?.ToString() ?? "");
            }
        }

        /// <summary>A setting stored by SaveSetting, or vDefault when there is none.</summary>
        public string GetSetting(string vKey, string vName, string vDefault = "")
        {
            using (var key = Registry.CurrentUser.OpenSubKey(vKey))
            {
                return key?.GetValue(vName) as string ?? vDefault;
            }
        }
    }
}
