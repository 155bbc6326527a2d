using System;
using System.Collections.Generic;
using System.Diagnostics;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public static class UsageLogger
    {
        /// <summary>
        /// Logs a usage event with details regarding the Office application being
        /// worked with at the time of the event.
        /// </summary>
        /// <param name="usageEvent">The type of usage event to log.</param>
        /// <param name="appInfo">Details pertaining to the associated Office application.</param>
        public static void Log(ActionName usageEvent, ParsedAppInfo appInfo)
        {
            // Every value comes from appInfo, so appInfo must not be null; a null here throws
            // before LogUsage's try block.
            var fields = new Dictionary<string, string>
            {
                { "application", appInfo.AppName },
                { "appVersion", appInfo.AppVersion },
                { "addinName", appInfo.AddinFilename },
                { "addinPath", appInfo.AddinPath },
                { "appFriendly", appInfo.FullProductName },
                { "officeProductName", appInfo.OfficeProductName },
            };

            LogUsage(usageEvent, fields);
        }

        /// <summary>
        /// Logs a usage event with details of a specific Add-in.
        /// </summary>
        /// <param name="usageEvent">The type of usage event to log.</param>
        /// <param name="addinName">The name of the relevant Add-in.</param>
        public static void Log(ActionName usageEvent, string addinName = null)
        {
            var fields = new Dictionary<string, string>();

            // Null or empty names are left out rather than logged as empty fields.
            if (!string.IsNullOrEmpty(addinName))
            {
                fields.Add("addinName", addinName);
            }

            LogUsage(usageEvent, fields);
        }

        /// <summary>
        /// Handles the common logic for writing a usage log entry.
        /// </summary>
        /// <param name="usageEvent">The type of usage event to log.</param>
        /// <param name="fields">The relevant metadata associated with the usage event.</param>
        private static void LogUsage(ActionName usageEvent, Dictionary<string, string> fields)
        {
            // Usage logging must never break the caller, so failures are only logged as errors.
            try
            {
                var processName = Process.GetCurrentProcess().ProcessName;
                // The process name has no extension, so ".exe" is added; a dictionary that already
                // holds "APP" throws here and is caught below.
                fields.Add("APP", processName + ".exe");
                BelreVo.Utilities.Atlas.Log.Usage(usageEvent.ToString(), fields);
            }
            catch (Exception ex)
            {
                BelreVo.Utilities.Atlas.Log.Error("Error writing usage log entry: " + usageEvent, ex);
            }
        }
    }
}
