using System;
using System.Collections.Generic;
using System.Globalization;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    /// <summary>
    /// Collection of helpful utilties for processing and interpreting Belrevo for Office Termination
    /// Logging. All methods exposed here are static.
    /// </summary>
    public static class TerminationLoggerUtilities
    {
        private const string Excel_Process_Name = "EXCEL.EXE";

        private const string Word_Process_Name = "WINWORD.EXE";

        private const string PowerPoint_Process_Name = "POWERPNT.EXE";

        private const string Outlook_Process_Name = "OUTLOOK.EXE";

        private const string OneNote_Process_Name = "ONENOTE.EXE";

        private const string Word_Long_Name = "Microsoft Word";

        private const string Excel_Long_Name = "Microsoft Excel";

        private const string PowerPoint_Long_Name = "Microsoft PowerPoint";

        private const string OneNote_Long_Name = "Microsoft OneNote";

        private const string Outlook_Long_Name = "Microsoft Outlook";

        private const string Word_Short_Name = "Word";

        private const string Excel_Short_Name = "Excel";

        private const string PowerPoint_Short_Name = "PowerPoint";

        private const string Outlook_Short_Name = "Outlook";

        private const string OneNote_Short_Name = "OneNote";

        private const string Unknown = "Unknown";

        /// <summary>
        /// Round-trip format for the Timestamp value. UTC input gives for example
        /// "2020-05-01T13:04:05Z". Precision is whole seconds, which the crash-time comparison
        /// inherits.
        /// </summary>
        private const string RegistryTimestampFormat = "yyyy-MM-ddTHH:mm:ssK";

        /// <summary>
        /// Keys are exact and case-sensitive. Both "Microsoft Outlook" and "Outlook" map to Outlook
        /// because add-ins report either one.
        /// </summary>
        private static Dictionary<string, string> LongToShortOfficeApplicationNames = new Dictionary<string, string>
        {
            { Word_Long_Name, Word_Short_Name },
            { Excel_Long_Name, Excel_Short_Name },
            { PowerPoint_Long_Name, PowerPoint_Short_Name },
            // Normalized Outlook Long Name
            { Outlook_Long_Name, Outlook_Short_Name},
            // Incorrect long name, but some implementations of Office addons do return this long name.
            { Outlook_Short_Name, Outlook_Short_Name },
            { OneNote_Long_Name, OneNote_Short_Name }
        };

        private static Dictionary<string, string> ProcessToShortOfficeApplicationNames = new Dictionary<string, string>
        {
            { Word_Process_Name, Word_Short_Name },
            { Excel_Process_Name, Excel_Short_Name },
            { PowerPoint_Process_Name, PowerPoint_Short_Name },
            { Outlook_Process_Name, Outlook_Short_Name },
            { OneNote_Process_Name, OneNote_Short_Name }
        };

        private static Dictionary<string, string> LongToProcessApplicationNames = new Dictionary<string, string>
        {
            { Word_Long_Name, Word_Process_Name },
            { Excel_Long_Name, Excel_Process_Name },
            { PowerPoint_Long_Name, PowerPoint_Process_Name },
            // Incorrect long name, but some implementations of Office addons do return this long name.
            { Outlook_Short_Name, Outlook_Process_Name},
            // Normalized Outlook Long Name
            { Outlook_Long_Name, Outlook_Process_Name },
            { OneNote_Long_Name, OneNote_Process_Name }
        };

        private static Dictionary<string, string> ShortOfficeVersionToHumanVersion = new Dictionary<string, string>
        {
            { "12.0", "2007" },
            { "14.0", "2010" },
            { "15.0", "2013" },
            { "16.0", "2016" },
        };

        /// <summary>
        /// Shortens the long (Standard) official name of an Office Application
        /// <example>Microsoft Word -> Word</example>
        /// </summary>
        public static string ShortenOfficeName(string appLongName)
        {
            // Unrecognised names become "Unknown", and ContainsKey throws on a null name.
            if (!LongToShortOfficeApplicationNames.ContainsKey(appLongName))
            {
                return Unknown;
            }
            return LongToShortOfficeApplicationNames[appLongName];
        }

        /// <summary>
        /// Builds the standard application name from the short application name
        /// <example>WINWORD.EXE -> Word -> Microsoft Word</example>
        /// </summary>
        public static string StandardAppNameFromProcess(string processName)
        {
            var shortName = ShortenProcessName(processName);
            if (shortName != Unknown)
            {
                return $"Microsoft {shortName}";
            }

            return Unknown;
        }

        /// <summary>
        /// Shortens the (Mangled) official name of an Office Application
        /// <example>WINWORD.EXE -> Word</example>
        /// </summary>
        public static string ShortenProcessName(string appName)
        {
            if (!ProcessToShortOfficeApplicationNames.ContainsKey(appName))
            {
                return Unknown;
            }
            return ProcessToShortOfficeApplicationNames[appName];
        }

        /// <summary>
        /// Checks to see if a process is one of the monitored processes.
        /// </summary>
        public static bool IsOfficeProcess(string processName)
        {
            return ProcessToShortOfficeApplicationNames.ContainsKey(processName);
        }

        /// <summary>
        /// Transforms the standard long name to the standard process name
        /// <example>Microsoft Excel -> EXCEL.EXE</example>
        /// </summary>
        public static string ConvertToProcessName(string appName)
        {
            if (!LongToProcessApplicationNames.ContainsKey(appName))
            {
                return Unknown;
            }
            return LongToProcessApplicationNames[appName];
        }

        /// <summary>
        /// Transforms a 12.0, 14.0, 15.0, 16.0, to 2007, 2010, 2013, 2016 respectively
        /// </summary>
        public static string ToHumanVersion(string version)
        {
            if (!ShortOfficeVersionToHumanVersion.ContainsKey(version))
            {
                return Unknown;
            }
            return ShortOfficeVersionToHumanVersion[version];
        }

        /// <summary>
        /// Formats a datetime for inserting in the registry with Office Termination Logger.
        /// </summary>
        /// <param name="utc"></param>
        /// <returns></returns>
        public static string FormatRegistryTimestamp(DateTime utc)
        {
            // ToUniversalTime treats an Unspecified kind as local time, so callers should pass UTC
            // values.
            return utc.ToUniversalTime().ToString(RegistryTimestampFormat, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Converts a string of timestamp format to a DateTime
        /// </summary>
        /// <param name="value"></param>
        /// <param name="utc"></param>
        /// <returns></returns>
        public static bool TryParseRegistryTimestamp(string value, out DateTime utc)
        {
            // AssumeUniversal reads a string without an offset as UTC, and AdjustToUniversal
            // returns Kind Utc, so values match DateTime.UtcNow comparisons.
            return DateTime.TryParse(
                    value,
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal,
                    out utc);
        }

        /// <summary>
        /// Checks to see if the loggedname and orphanname are from the same Office application
        /// <example>WINWORD.EXE -> Word, Microsoft Word -> Word</example>
        /// </summary>
        public static bool IsCorrespondingApplication(string loggedName, string orphanName)
        {
            // Two unknown names both map to "Unknown" and therefore compare as corresponding.
            return ShortenOfficeName(orphanName) == ShortenProcessName(loggedName);
        }

        /// <summary>
        /// Creates the props object required for Usage Logging an Office Crash or Terminate event.<br/><br/>
        /// Required: <br/>
        /// EventType - determines which properties are necessary <br/>
        /// LogSource - self-explanatory <br/>
        /// Orphan - this is a matched orphaned process entry from registry <br/>
        /// ErrorModel - for crash events <br/>
        /// AdditionalProps - any other additional properties<br/>
        /// </summary>
        /// <param name="eventType"></param>
        /// <param name="logSource"></param>
        /// <param name="orphan"></param>
        /// <param name="errorModel"></param>
        /// <param name="additionalProps"></param>
        /// <returns></returns>
        public static Dictionary<string, string> BuildEventProps(
            UsageEventType eventType,
            LogGenerationSource logSource,
            AppStartRegInfoModel orphan,
            EventLogApplicationErrorModel errorModel = null,
            Dictionary<string, string> additionalProps = null)
        {
            if (eventType == UsageEventType.OfficeAppCrash && errorModel == null)
            {
                throw new ArgumentNullException(nameof(errorModel), "Missing required argument when Event Type is Office App Crash.");
            }

            // A supplied additionalProps dictionary is filled in place and returned. Any key it
            // already holds that is added below makes Add throw.
            var props = additionalProps ?? new Dictionary<string, string>();
            var applicationName = ShortenOfficeName(orphan.Name);

            props.Add("APP", orphan.Name);
            props.Add("AppVersion", orphan.Version);
            props.Add("AppBitness", orphan.Bitness);
            props.Add("appFriendly", $"{applicationName} {ToHumanVersion(orphan.Version)}");
            // The PID is serialized as a JSON number, for example @JSON:4812.
            props.Add("appPid", "@JSON:" + JsonConvert.SerializeObject(Convert.ToInt32(orphan.ProcessID)));

            if (eventType == UsageEventType.OfficeAppCrash)
            {
                props.Add("faultingModuleName", errorModel.ModuleName);
                props.Add("faultingModuleVersion", errorModel.ModuleVersion);
                props.Add("faultingModulePath", errorModel.ModulePath);
                props.Add("faultOffset", errorModel.Offset);
                props.Add("officeVersionLong", errorModel.ApplicationVersion);
            }

            props.Add("generatedBy", logSource.ToString());
            return props;
        }
    }
}
