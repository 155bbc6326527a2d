/*
 * Holds the tunables read from the ZalleVia and Diagnostics registry folders through
 * RegistryHelper, each falling back to a constant default. Every property reads the registry again
 * on each access. Some getters adjust what they read: the check interval becomes milliseconds, the
 * click delay is capped by the system double-click time, the event-log delay has a floor, and
 * undefined launch behaviors revert to the default.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public static class Settings
    {
        public const LaunchBehaviorType DefaultLaunchBehavior = LaunchBehaviorType.MonitorBelreVoProcessesOnCitrix;
        public const bool DefaultCheckState = true;
        /// <summary>
        /// Stored in seconds; TimeBetweenChecksInMs multiplies by 1000, so the default 30 becomes
        /// 30000 ms.
        /// </summary>
        private const int DefaultTimeBetweenChecksInSeconds = 30;
        internal const int DefaultRepeatEnableThreshold = 4;
        internal const int DefaultDaysToKeepHistory = 2;
        private const int DefaultSingleClickDelay = 400;
        private const string DefaultSkipOfficeProducts = "Outlook";
        private const bool DefaultDisableListenOutlookEventLog = false;
        private const int DefaultEventLogNotificationMaxDelayInSeconds = 15;
        private const bool DefaultAddOptimizeForCompatibility = true;
        private const bool DefaultDisableAutoUploadDmpFiles = false;

        //Hard maximum values
        private const int MinEventLogNotificationMaxInterval = 6;

        //RegistryKeys
        public const string ZalleViaRegistryFolder = "ZalleVia";
        public const string DiagnosticsRegistryFolder = "Diagnostics";
        public const string ShouldCheckForDisabledAddinsRegValue = "ShouldCheckForDisabledAddins";
        const string MaxSingleClickDelayRegValue = @"MaxSingleClickDelay";
        const string TimeBetweenChecksRegValue = @"TimeBetweenChecks";
        const string RepeatEnableThresholdRegValue = @"RepeatEnableThreshold";
        const string DaysToKeepHistoryRegValue = @"DaysToKeepHistory";
        const string AllowUploadDiagnosticsRegValue = @"AllowUpload";
        const string SkipOfficeProductsRegValue = @"SkipOfficeProducts";
        const string LaunchBehaviorRegValue = @"LaunchBehavior";
        const string DisableListenOutlookEventLogRegValue = @"DisableListenOutlookEventLog";
        const string EventLogNotificationMaxDelayInSecondsRegValue = @"EventLogNotificationMaxDelayInSeconds";
        const string DisableAutoUploadDmpFilesRegValue = @"DisableAutoUploadDmpFiles";
        
        public static bool ShouldCheckForDisabledAddins => RegistryHelper.GetRegistryBoolSetting(ZalleViaRegistryFolder, ShouldCheckForDisabledAddinsRegValue, DefaultCheckState);
        public static int TimeBetweenChecksInMs => RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, TimeBetweenChecksRegValue, DefaultTimeBetweenChecksInSeconds) * 1000;
        public static int RepeatEnableThreshold => RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, RepeatEnableThresholdRegValue, DefaultRepeatEnableThreshold);
        /// <summary>
        /// ReenableHistory prunes entries older than this many days, so together with
        /// RepeatEnableThreshold (default 4) it decides how many re-enables in how short a window
        /// freeze an add-in.
        /// </summary>
        public static int DaysToKeepHistory => RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, DaysToKeepHistoryRegValue, DefaultDaysToKeepHistory);
        public static int SingleClickDelay
        {
            get
            {
                int registrySetting = RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, MaxSingleClickDelayRegValue, DefaultSingleClickDelay);
                // Zero or negative registry values are treated as unset and replaced by 400 before
                // the comparison.
                if (registrySetting <= 0)
                {
                    registrySetting = DefaultSingleClickDelay;
                }
                int systemSetting = SystemInformation.DoubleClickTime;
                if (systemSetting <= 0)
                {
                    return registrySetting;
                }
                // The smaller delay wins: system 500 and registry 400 give 400, and system 200
                // gives 200; a non-positive system value leaves the registry value as is.
                return Math.Min(systemSetting, registrySetting);
            }
        }
        public static string SkipOfficeProducts => RegistryHelper.GetRegistryStringSetting(ZalleViaRegistryFolder, SkipOfficeProductsRegValue, DefaultSkipOfficeProducts);
        /// <summary>
        /// Reads the Diagnostics folder, not ZalleVia, and reuses DefaultCheckState, so uploads are
        /// allowed when the value is absent.
        /// </summary>
        public static bool AllowUploadDiagnostics => RegistryHelper.GetRegistryBoolSetting(DiagnosticsRegistryFolder, AllowUploadDiagnosticsRegValue, DefaultCheckState);
        public static bool DisableListenOutlookEventLog => RegistryHelper.GetRegistryBoolSetting(ZalleViaRegistryFolder, DisableListenOutlookEventLogRegValue, DefaultDisableListenOutlookEventLog);
        public static int EventLogNotificationMaxDelayInSeconds
        {
            get
            {
                int registrySetting = RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, EventLogNotificationMaxDelayInSecondsRegValue,
                    DefaultEventLogNotificationMaxDelayInSeconds);
                // Floor of six seconds: a registry value of 3 is raised to 6, while the default 15
                // passes unchanged.
                return Math.Max(MinEventLogNotificationMaxInterval, registrySetting);
            }
        }
        public static bool DisableAutoUploadDmp => RegistryHelper.GetRegistryBoolSetting(ZalleViaRegistryFolder, DisableAutoUploadDmpFilesRegValue, DefaultDisableAutoUploadDmpFiles);

        /// <summary>
        /// Out-of-range raw values such as 0 or 5 fall back to MonitorBelreVoProcessesOnCitrix
        /// instead of reaching the switch in LifetimeManager.
        /// </summary>
        public static LaunchBehaviorType LaunchOption
        {
            get
            {
                int raw = RegistryHelper.GetRegistryIntSetting(ZalleViaRegistryFolder, LaunchBehaviorRegValue, (int)DefaultLaunchBehavior);
                if (!Enum.IsDefined(typeof(LaunchBehaviorType), raw))
                {
                    Log.Error($"Invalid LaunchBehavior setting: {raw}");
                    return DefaultLaunchBehavior;
                }
                return (LaunchBehaviorType)raw;
            }
        }

        /// <summary>
        /// Values are stored in the registry as these explicit integers, so renumbering a member
        /// changes how existing settings are read; Enum.IsDefined in LaunchOption accepts only 1
        /// through 4.
        /// </summary>
        public enum LaunchBehaviorType
        {
            RunContinously = 1,
            CheckOnceAndExit = 2,
            MonitorBelreVoProcessesOnCitrix = 3,
            MonitorBelreVoProcesses = 4
        }       
    }
}
