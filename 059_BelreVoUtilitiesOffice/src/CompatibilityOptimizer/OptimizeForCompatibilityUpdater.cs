using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.CompatibilityOptimizer
{
    /// <summary>
    /// Office applications can optimize for compatibility which currently (as of 1-Feb-2018) effectively kills the GPU usage
    /// when moving Office application windows between monitors possessing different Media Presentation Foundation (MPF) rendering DPI.
    ///
    /// Collaboration platform team recommends the maintaining of this "Optimize for Compatibility" value as disabled.
    /// </summary>
    /// <remarks>
    /// Needed for the following Office versions: 2016
    /// Not needed for the following Office versions: 2013 (Korea only), Click-to-Run versions (2013/1306 or later, or builds 16626.20148 or later of Office 2016)
    /// Not sure about the following versions: Office 365
    /// </remarks>
    /// <remarks>
    /// Office 2016: https://support.microsoft.com/en-us/help/3213630/internet-explorer-uses-software-only-rendering-when-the-dpi-setti
    /// Office 2013 Click-to-Run: https://support.microsoft.com/en-us/help/3126387/office-client-apps-see-a-black-box-or-no-content-in-controls-o
    /// </remarks>
    public class OptimizeForCompatibilityUpdater
    {
        /// <summary>
        /// Disables the compatibility rendering option for one Office application by setting
        /// RenderForMonitorDpi to 0.
        /// </summary>
        private readonly IApplicationOptimizerSettings _applicationOptimizerSettings;
        private const string ActionName = "OptimizeForCompatibility";

        /// <summary>
        /// Each factory pairs the application's options key with its own opt-in flag from Settings.
        /// </summary>
        public static OptimizeForCompatibilityUpdater ForExcel()
        {
            var settings = new ApplicationOptimizerSettings(
                "Excel",
                Settings.ShouldAddExcelOptimizeForCompatibility,
                ApplicationOptimizerSettings.ExcelOptionsPath);

            return new OptimizeForCompatibilityUpdater(settings);
        }

        public static OptimizeForCompatibilityUpdater ForPowerPoint()
        {
            var settings = new ApplicationOptimizerSettings(
                "PowerPoint",
                Settings.ShouldAddPowerPointOptimizeForCompatibility,
                ApplicationOptimizerSettings.PowerPointOptionsPath);

            return new OptimizeForCompatibilityUpdater(settings);
        }

        public static OptimizeForCompatibilityUpdater ForWord()
        {
            var settings = new ApplicationOptimizerSettings(
                "Word",
                Settings.ShouldAddWordOptimizeForCompatibility,
                ApplicationOptimizerSettings.WordOptionsPath);

            return new OptimizeForCompatibilityUpdater(settings);
        }

        public static OptimizeForCompatibilityUpdater ForOutlook()
        {
            var settings = new ApplicationOptimizerSettings(
                "Outlook",
                Settings.ShouldAddOutlookOptimizeForCompatibility,
                ApplicationOptimizerSettings.OutlookOptionsPath);

            return new OptimizeForCompatibilityUpdater(settings);
        }

        internal OptimizeForCompatibilityUpdater(IApplicationOptimizerSettings applicationOptimizerSettings)
        {
            // Null is refused up front so that Update can use the settings without checking.
            _applicationOptimizerSettings = applicationOptimizerSettings ?? throw new ArgumentNullException(nameof(applicationOptimizerSettings));
        }

        /// <summary>
        /// Checks if application settings are enabled and, if so, disables the Optimize for Compatibility option.
        /// This function will not do anything if the application is not installed (meaning no corresponding registry directory) or 
        /// if the user has manually disabled this feature on service at run time or at client's file system.
        /// </summary>
        public void Update()
        {
            try
            {
                // Writes only when Office 16 is present, the opt-in flag is set and the value is
                // not already 0. A missing value counts as needing the write, so a missing value
                // is created as 0.
                if (_applicationOptimizerSettings.IsOffice16Installed && _applicationOptimizerSettings.ShouldOptimizeForCompatibility &&
                    (_applicationOptimizerSettings.RenderForMonitorDpi != default(int) || _applicationOptimizerSettings.RenderForMonitorDpi == null))
                {
                    Log.Info($"Setting {_applicationOptimizerSettings.Name}'s Optimize for Compatibility");
                    Log.Usage(ActionName, new Dictionary<string, string>
                        {
                            { "Action", "Update" },
                            { "Application", _applicationOptimizerSettings.Name }
                        });
                    // Assigning 0 here is what turns the compatibility rendering option off.
                    _applicationOptimizerSettings.RenderForMonitorDpi = 0;
                }
            }
            catch (Exception ex)
            {
                Log.Error($"Error updating {_applicationOptimizerSettings.Name}'s Optimize for Compatibility settings", ex);
            }
        }
    }
}
