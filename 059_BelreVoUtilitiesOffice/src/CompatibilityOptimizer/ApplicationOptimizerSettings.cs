using System;
using Microsoft.Win32;

namespace BelreVo.Utilities.Office.CompatibilityOptimizer
{
    /// <summary>
    /// Per-application access to the Office 16 RenderForMonitorDpi value under HKCU. The registry
    /// lookups can be swapped through the internal constructor.
    /// </summary>
    internal class ApplicationOptimizerSettings : IApplicationOptimizerSettings
    {
        public const string ExcelOptionsPath = @"SOFTWARE\Microsoft\Office\16.0\Excel\Options";
        public const string OutlookOptionsPath = @"SOFTWARE\Microsoft\Office\16.0\Outlook\Options";
        public const string PowerPointOptionsPath = @"SOFTWARE\Microsoft\Office\16.0\PowerPoint\Options";
        public const string WordOptionsPath = @"SOFTWARE\Microsoft\Office\16.0\Word\Options";

        private const string RenderForMonitorDpiRegKeyName = "RenderForMonitorDpi";

        private readonly Func<bool> _shouldOptimizeForCompatibility;
        private readonly string _officeOptionsKeyPath;
        private readonly Func<string, string, object> _getRenderForMonitorDpiSetting;
        private readonly Func<string, bool> _doesKeyPathExist;

        public ApplicationOptimizerSettings(string name, Func<bool> shouldOptimizeForCompatibility, string officeOptionsKeyPath) :
            this(name, shouldOptimizeForCompatibility, officeOptionsKeyPath, RegistryKeyExists, GetValueOrNull)
        { }

        /// <summary>
        /// Takes the key-existence and value readers as delegates so they can be replaced. Writes
        /// always go straight to HKCU.
        /// </summary>
        internal ApplicationOptimizerSettings(
            string name,
            Func<bool> shouldOptimizeForCompatibility,
            string officeOptionsKeyPath,
            Func<string, bool> doesKeyPathExist,
            Func<string, string, object> getRenderForMonitorDpiSetting)
        {
            Name = name;
            _shouldOptimizeForCompatibility = shouldOptimizeForCompatibility;
            _officeOptionsKeyPath = officeOptionsKeyPath;
            _doesKeyPathExist = doesKeyPathExist;
            _getRenderForMonitorDpiSetting = getRenderForMonitorDpiSetting;
        }

        public string Name { get; }

        /// <summary>
        /// Evaluated on every read, so a change to the underlying flag takes effect without
        /// rebuilding this object.
        /// </summary>
        public bool ShouldOptimizeForCompatibility => _shouldOptimizeForCompatibility();

        public bool IsOffice16Installed => _doesKeyPathExist(_officeOptionsKeyPath);

        /// <summary>
        /// RenderForMonitorDpi registry key will only be used by the application if the key exists.
        /// The setting does not work for Office16 applications when the HardwareGraphicsAcceleration 
        /// registry value under the OfficeGraphics key is enabled (using value data 0x1) for the user. 
        /// 
        /// The possible values are:
        /// 0, which means that the user can see a blurry UI when changing the display scale factor for a monitor
        /// 1, which means that the user can see the UI and its output correctly when changing the display scale factor for a monitor
        /// To optimize for visuals, set RenderForMonitorDpi to 1. To optimize for performance, set it to 0.
        /// This setting can be modified from the Outlook Options dialog. In addition, it can be added or modified under the registry subkey Software\Policies\Microsoft\Office\16.0\Outlook\Options
        /// </summary>
        public int? RenderForMonitorDpi
        {
            get
            {
                object value = _getRenderForMonitorDpiSetting(_officeOptionsKeyPath, RenderForMonitorDpiRegKeyName);
                // A missing key or value gives null; any other value is converted to int, so a
                // DWORD of 1 reads as 1.
                return value == null ? (int?)null : Convert.ToInt32(value);
            }
            set
            {
                // The setter only writes; clearing the value by assigning null is refused.
                if (value == null)
                {
                    throw new ArgumentNullException($"Erasing {nameof(RenderForMonitorDpi)} not implemented.");
                }

                using (RegistryKey optionsKey = Registry.CurrentUser.OpenSubKey(_officeOptionsKeyPath, true))
                {
                    // When the options key is missing the write is silently skipped and no key is
                    // created.
                    if (optionsKey == null)
                    {
                        return;
                    }

                    // An int is stored as a REG_DWORD.
                    optionsKey.SetValue(RenderForMonitorDpiRegKeyName, value.Value);
                }
            }
        }

        private static bool RegistryKeyExists(string settingPath)
        {
            using (RegistryKey optionsKey = Registry.CurrentUser.OpenSubKey(settingPath, false))
            {
                return optionsKey != null;
            }
        }

        private static object GetValueOrNull(string settingPath, string settingName)
        {
            using (RegistryKey optionsKey = Registry.CurrentUser.OpenSubKey(settingPath, false))
            {
                return optionsKey?.GetValue(settingName);
            }
        }
    }
}
