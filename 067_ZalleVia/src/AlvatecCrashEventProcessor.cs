/*
 * Recognizes Windows Error Reporting entries that describe an application crash and writes one
 * usage log entry for each new one. Process rejects anything that is not an Information entry with
 * id 1001 from that source, or that has too few replacement strings. It then requires "APPCRASH"
 * in field 2 and skips entries whose event index was already cached by
 * SeemsLikeWeAlreadyLoggedThis. The logged properties are read from fixed positions listed in
 * AppCrashField. Returning true makes EventLogProcessor.HandleEntry stop offering the entry to
 * later processors.
 */
#region Using Directives

using System.Collections.Generic;
using System.Diagnostics;

using BelreVo.Utilities.Atlas.TerminationLogging;

#endregion

namespace ZalleVia
{
    public class AlvatecCrashEventProcessor : EventLogProcessor
    {
        public override bool Process(EventLogEntry entry)
        {
            // The length must exceed Highest (9) so every AppCrashField index is readable; a
            // 9-element array, indexes 0 to 8, is rejected here rather than throwing at index 9.
            if (entry.EntryType != EventLogEntryType.Information ||
                entry.InstanceId != 1001 ||
                entry.Source != "Windows Error Reporting" ||
                entry.ReplacementStrings.Length <= AppCrashField.Highest)
            {
                return false;
            }

            var rp = entry.ReplacementStrings;
            if (rp[AppCrashField.AppCrash] != "APPCRASH")
            {
                return false;
            }

            // Deduplication runs only after the filters, so only matching crash entries are added
            // to the shared cache.
            if (SeemsLikeWeAlreadyLoggedThis(entry))
            {
                return false;
            }

            // from observation this is being deduped for the same error for Excel - need to test for Word/Outlook (they should be similar)
            var logWriteProps = new Dictionary<string, string>(EventTimeProps(entry))
            {
                { "APP", TerminationLoggerUtilities.StandardAppNameFromProcess(rp[AppCrashField.OfficeProcessName]) },
                { "AppVersion", GetShortVersion(rp[AppCrashField.OfficeAppVersion]) },
                { "officeVersionLong", rp[AppCrashField.OfficeAppVersion] },
                { "faultingModuleName", rp[AppCrashField.FaultingModuleName] },
                { "faultingModuleVersion", rp[AppCrashField.FaultingModuleVersion] },
            };
            WriteEventToUsageLog("AlvatecCrashEvent", logWriteProps);
            return true;
        }

        /// <summary>
        /// Highest must stay equal to the largest index here, because the length check in Process
        /// relies on it.
        /// </summary>
        private static class AppCrashField
        {
            public const int AppCrash = 2;
            public const int OfficeProcessName = 5;
            public const int OfficeAppVersion = 6;
            public const int FaultingModuleName = 8;
            public const int FaultingModuleVersion = 9;
            public const int Highest = 9;
        }
    }
}
