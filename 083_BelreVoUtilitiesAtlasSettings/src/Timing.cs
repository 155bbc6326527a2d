/*
 * Helpers that tag every settings timer and timing log entry with the shared AtlasSettings app
 * name and timing event. They also measure the seconds elapsed since the current process started.
 */
using System.Diagnostics;
using System;

namespace BelreVo.Utilities.Atlas.Settings
{
    public static class Timing
    {
        private const string AtlasSettingsTimingEvent = "AtlasSettingsTiming";
        private const string AtlasSettingsAppName = "AtlasSettings";

        public static AtlasAndUsageTimer NewAtlasAndUsageTimer(TimingEvent eventName, string atlasMessage = null)
        {
            // All settings timers use the same app name and timing event, so just hard-code them.
            return new AtlasAndUsageTimer(eventName.ToString(), AtlasSettingsAppName, null, AtlasSettingsTimingEvent, atlasMessage);
        }

        public static void LogSettingsTiming(TimingEvent eventName, double elapsedTimeInSeconds)
        {
            // The elapsed seconds are narrowed to float for Log.LogTiming.
            Log.LogTiming(eventName.ToString(), (float) elapsedTimeInSeconds, AtlasSettingsAppName, null, AtlasSettingsTimingEvent);
        }

        public static double TimeSinceProcessStart(DateTime? toTime = null)
        {
            using (var process = Process.GetCurrentProcess())
            {
                // Defaults to the current local time. A cutoff 5 seconds after process start
                // yields 5.0, and toTime should be local time because Process.StartTime is.
                var cutoffTime = toTime ?? DateTime.Now;

                return cutoffTime.Subtract(process.StartTime).TotalSeconds;
            }
        }
    }
}
