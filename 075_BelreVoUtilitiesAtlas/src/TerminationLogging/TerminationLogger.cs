/*
 * Tracks Office application sessions in HKCU so that a later pass can find the ones that ended
 * without being cleared. RecordAppStartInfo writes one subkey per process, holding the name, the
 * major.minor version, the bitness and a UTC timestamp. ClearAppStartInfo deletes that subkey when
 * the session ends normally. LogAndClearOrphanedProcesses reads every subkey and keeps those whose
 * PID no longer runs as the expected executable. It matches each one against Application Error
 * event records, sends a crash or terminate usage event plus a warning, and then deletes the
 * subkey. Registry, process and event log access sit in protected virtual methods that subclasses
 * can replace.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Linq;
using System.Runtime.InteropServices;

using Microsoft.Win32;

using AtlasLog = BelreVo.Utilities.Atlas.Log;

namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    /// <summary>
    /// Service for recording BelreVo for Office application instances, regularly checking to see if recorded instances have terminated, and sending a Clp message if they have
    /// </summary>
    public class TerminationLogger : ITerminationLogger
    {
        /// <summary>
        /// The maximum amount of process entries to store in the registry at a time. Records of abnormal application terminations
        /// are deleted after a certain amount to avoid cluttering the registry
        /// </summary>
        public const int MaxRegEntryCount = 15;

        /// <summary>
        /// HKCU path whose child subkeys each hold one recorded session. GetAppStartInfoEntries
        /// only reads children whose names start with MonitoringPrefix.
        /// </summary>
        private const string SessionLoggingPath = @"Software\BelreVo\OfficeIntegration\Diagnostic\SessionLogger";
        /// <summary>
        /// A subkey is named prefix plus PID, for example "Monitor_4242". The reader splits on '_'
        /// and parses the second part back into the PID.
        /// </summary>
        private const string MonitoringPrefix = "Monitor_";
        /// <summary>
        /// Static, so it is shared by every instance in the process. It counts consecutive
        /// orphan-scan passes that hit an error.
        /// </summary>
        private static int CurrentErrorCount = 0;
        private const int MaxErrorCount = 3;

        /// <summary>
        /// Value names stored inside each Monitor_ subkey. Operations is read here but not written
        /// by this class; when present, it holds a comma-separated list.
        /// </summary>
        private static class ApplicationRegistryModel
        {
            public const string NameLabel = "Name";
            public const string VersionLabel = "Version";
            public const string BitnessLabel = "Bitness";
            public const string TimestampLabel = "Timestamp";
            public const string OperationsLabel = "Operations";
        }

        /// <summary>
        /// For recording a new instance of a Belrevo for Office application session to HKCU
        /// </summary>
        /// <param name="processId">PID to be recorded</param>
        /// <param name="applicationName">Human-readable name of the BelreVo For Office application (e.g. "Microsoft Excel")</param>
        /// <param name="applicationVersion">Major version of the application (eg., "14.0" or "15.0")</param>
        /// <param name="applicationBitness">"32" or "64"</param>
        public void RecordAppStartInfo(int processId, string applicationName, string applicationVersion, string applicationBitness)
        {
            try
            {
                // Pruning runs before the new key is written. With 15 or more older entries
                // already stored, 16 can exist after this call unless the PID was already
                // recorded.
                ClearExcessRegistryEntries();

                // The version needs at least two dot-separated parts: "16.0.4266.1001" gives
                // "16.0". A one-part or null version throws, the exception is logged below, and
                // nothing is recorded.
                var versionParts = applicationVersion.Split('.');
                string majorMinor = versionParts[0] + "." + versionParts[1];
                string keyPath = ConstructRegistryKeyName(processId);
                RecordProcessInformationToRegistry(keyPath, applicationName, majorMinor, applicationBitness);
            }
            catch (Exception e)
            {
                // Errors are logged and never rethrown, so recording a start cannot fail the
                // caller.
                Log.Error(e);
            }
        }

        /// <summary>
        /// For clearing a Belrevo for Office application entry from HKCU. 
        /// This method should be called when ending any given Belrevo for Office application instance
        /// </summary>
        /// <param name="processId"></param>
        public void ClearAppStartInfo(int processId)
        {
            try
            {
                var itemName = MonitoringPrefix + processId.ToString();
                var keyPath = SessionLoggingPath + @"\" + itemName;
                // DeleteSubKey throws when the key does not exist. Clearing a PID that was never
                // recorded, or was already cleared, therefore ends up in the catch below as a
                // logged error.
                DeleteProcessInformationFromRegistry(keyPath);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        /// <summary>
        /// Checks registry key for records of Belrevo for Office application starts, checks if the process is still running, if not then checks eventlog for relevant application crash events
        /// Subsequently sends Clp messages for either application terminations or crashes and clears the stale entry from the registry
        /// </summary>
        public void LogAndClearOrphanedProcesses()
        {
            bool proposed_hadErrors = false;
            try
            {
                // Once three passes in a row have failed, every later call returns here. This
                // early return also skips the reset at the end of the method, so the count stays
                // at 3 for the rest of the process.
                if (CurrentErrorCount >= MaxErrorCount)
                {
                    return;
                }

                List<AppStartRegInfoModel> orphans = GetOrphanedAppStartInfo();
                List<EventLogApplicationErrorModel> errorLogs = new List<EventLogApplicationErrorModel>();
                // The event log is only read when there is at least one orphan. If reading it
                // fails, errorLogs stays empty, every orphan is reported as a plain termination,
                // and the pass counts as failed.
                if (orphans.Count > 0)
                {
                    try
                    {
                        errorLogs = GetEventLogs();
                    }
                    catch (Exception e)
                    {
                        Log.Error(e);
                        proposed_hadErrors = true;
                    }
                }
                foreach (AppStartRegInfoModel orphan in orphans)
                {
                    try
                    {
                        bool success = false;
                        // errorLogs is sorted newest first, so the first match is the most recent
                        // crash record for this PID that is not older than the recorded start.
                        foreach (var loggedError in errorLogs)
                        {
                            if (IsValidCrashEntry(loggedError, orphan))
                            {
                                BuildEventPropsAndLog(UsageEventType.OfficeAppCrash, orphan, loggedError);
                                success = true;
                                break;
                            }
                        }

                        if (!success)
                        {
                            BuildEventPropsAndLog(UsageEventType.OfficeAppTerminate, orphan);
                        }
                    }
                    catch (Exception e)
                    {
                        Log.Error(e);
                        proposed_hadErrors = true;
                    }
                    finally
                    {
                        // Runs even when reporting threw, so the subkey is removed and the same
                        // orphan is not reported again on the next pass, unless the delete itself
                        // fails.
                        ClearAppStartInfo(orphan.ProcessID);
                    }
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
                proposed_hadErrors = true;
            }
            // A clean pass resets the count to 0. Any caught error in this pass adds one: three
            // failing passes take it from 0 to 3.
            CurrentErrorCount = proposed_hadErrors ? CurrentErrorCount + 1 : 0;
        }

        /// <summary>
        /// A crash record matches only when the PID is the same, the record is not older than the
        /// recorded start, and both names shorten to the same application. For example, event name
        /// "EXCEL.EXE" and orphan name "Microsoft Excel" both become "Excel".
        /// </summary>
        private bool IsValidCrashEntry(EventLogApplicationErrorModel loggedError, AppStartRegInfoModel orphan)
        {
            return loggedError.ProcessID == orphan.ProcessID
                && loggedError.LogTimestamp >= orphan.Timestamp // If the crash log happened prior to our record of the start, then it isn't our crash representative
                && TerminationLoggerUtilities.IsCorrespondingApplication(loggedError.ApplicationName, orphan.Name);
        }

        /// <summary>
        /// Builds the usage properties and adds the interrupted operations, when present, both as
        /// the raw string and as a JSON array. It then sends a usage event named after the event
        /// type and writes a warning. A crash type is only passed here together with a matched
        /// error record, which BuildEventProps requires.
        /// </summary>
        private void BuildEventPropsAndLog(UsageEventType eventType, AppStartRegInfoModel orphan, EventLogApplicationErrorModel errorModel = null)
        {
            Dictionary<string, string> eventProps = TerminationLoggerUtilities.BuildEventProps(eventType, LogGenerationSource.TerminationLogger, orphan, errorModel);

            if (!string.IsNullOrEmpty(orphan.InterruptedOperations))
            {
                eventProps.Add("interruptedOperationsString", orphan.InterruptedOperations);
            }

            if (orphan.InterruptedOperationsArray != null)
            {
                // Uses the same "@JSON:" prefix convention that BuildEventProps applies to appPid.
                eventProps.Add("interruptedOperationsArray", "@JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(orphan.InterruptedOperationsArray));
            }

            AtlasLog.Usage(eventType.ToString(), eventProps);
            AtlasLog.Warn(ConstructLogMessage(eventType, orphan, errorModel));
        }

        /// <summary>
        /// The crash branch reads errorModel.ModuleName, so it depends on the caller always pairing
        /// OfficeAppCrash with a non-null error record. For example: "Detected abnormal termination
        /// of prior Excel session with process ID 4242. Application crashed in &lt;module&gt;."
        /// </summary>
        private string ConstructLogMessage(UsageEventType eventType, AppStartRegInfoModel orphan, EventLogApplicationErrorModel errorModel = null)
        {
            string log = $"Detected abnormal termination of prior {TerminationLoggerUtilities.ShortenOfficeName(orphan.Name)} session with process ID {orphan.ProcessID}.";
            if (eventType != UsageEventType.OfficeAppCrash)
            {
                return log + " No matching crash found in Event Log. User may have force-terminated the application.";
            }
            return log + $" Application crashed in {errorModel.ModuleName}.";
        }

        /// <summary>
        /// A name with no known mapping converts to "Unknown". That never equals a running process
        /// name ending in ".EXE", so such entries are always treated as orphans.
        /// </summary>
        private List<AppStartRegInfoModel> GetOrphanedAppStartInfo()
        {
            var entries = GetAppStartInfoEntries();
            var orphans = new List<AppStartRegInfoModel>();
            foreach (var entry in entries)
            {
                if (!IsProcessRunning(TerminationLoggerUtilities.ConvertToProcessName(entry.Name), entry.ProcessID))
                {
                    orphans.Add(entry);
                }
            }
            return orphans;
        }

        protected string ConstructRegistryKeyName(int processId)
        {
            string itemName = MonitoringPrefix + processId.ToString();
            return SessionLoggingPath + @"\" + itemName;
        }

        /// <summary>
        /// Virtual for testability in stubbing out the registry
        /// </summary>
        protected virtual void RecordProcessInformationToRegistry(string keyPath, string applicationName, string applicationVersion, string applicationBitness)
        {
            // CreateSubKey opens the key if it already exists, so recording the same PID again
            // overwrites its values and refreshes the timestamp. The timestamp is UTC with
            // whole-second precision.
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(keyPath))
            {
                key.SetValue(ApplicationRegistryModel.NameLabel, applicationName);
                key.SetValue(ApplicationRegistryModel.VersionLabel, applicationVersion);
                key.SetValue(ApplicationRegistryModel.BitnessLabel, applicationBitness);
                key.SetValue(ApplicationRegistryModel.TimestampLabel, TerminationLoggerUtilities.FormatRegistryTimestamp(DateTime.UtcNow));
            }
        }

        /// <summary>
        /// Virtual for testability in stubbing out the registry
        /// </summary>
        protected virtual void DeleteProcessInformationFromRegistry(string keyPath)
        {
            Registry.CurrentUser.DeleteSubKey(keyPath);
        }

        /// <summary>
        /// Virtual for testability in stubbing out for the calls to the OS which obtains a list of running processes.
        /// </summary>
        [DebuggerStepThrough]
        protected virtual bool IsProcessRunning(string processName, int processId)
        {
            try
            {
                // GetProcessById throws when no process has this id, and the catch turns that into
                // "not running". ProcessName has no extension, so ".EXE" is appended and compared
                // without regard to case: "excel" becomes "excel.EXE", which equals "EXCEL.EXE". A
                // PID reused by another program also counts as not running.
                using (var process = Process.GetProcessById(processId))
                {
                    var fullName = process.ProcessName + ".EXE";
                    return processName.Equals(fullName, StringComparison.InvariantCultureIgnoreCase);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Virtual for testability in stubbing out the registry
        /// </summary>
        protected virtual List<AppStartRegInfoModel> GetAppStartInfoEntries()
        {
            var osInfoEntries = new List<AppStartRegInfoModel>();
            using (var startUpRegRootKey = Registry.CurrentUser.OpenSubKey(SessionLoggingPath, true))
            {
                // With no root key there are no recorded sessions, so an empty list is returned.
                if (startUpRegRootKey == null)
                {
                    return osInfoEntries;
                }
                foreach (var itemName in startUpRegRootKey.GetSubKeyNames())
                {
                    if (itemName.StartsWith(MonitoringPrefix))
                    {
                        using (var appStartRegKey = startUpRegRootKey.OpenSubKey(itemName))
                        {
                            // The per-entry try means one unreadable subkey is logged and skipped
                            // without losing the others.
                            try
                            {
                                var nameValue = appStartRegKey.GetValue(ApplicationRegistryModel.NameLabel);
                                var versionValue = appStartRegKey.GetValue(ApplicationRegistryModel.VersionLabel);
                                var bitnessValue = appStartRegKey.GetValue(ApplicationRegistryModel.BitnessLabel);
                                var timestampValue = appStartRegKey.GetValue(ApplicationRegistryModel.TimestampLabel);
                                // Entries missing any of the four values, with a non-numeric PID
                                // (such as "Monitor_abc"), or with an unparsable timestamp are
                                // skipped without a log. They never appear in the list, so neither
                                // the orphan pass nor pruning touches them.
                                if (nameValue != null && versionValue != null && bitnessValue != null
                                    && timestampValue != null
                                    && Int32.TryParse(itemName.Split('_')[1], out var processId)
                                    && TerminationLoggerUtilities.TryParseRegistryTimestamp(timestampValue.ToString(), out var timestampUtc))
                                {
                                    string[] operations = null;
                                    var operationsValue = appStartRegKey.GetValue(ApplicationRegistryModel.OperationsLabel);
                                    if (operationsValue != null)
                                    {
                                        var opString = operationsValue.ToString();
                                        if (!string.IsNullOrEmpty(opString))
                                        {
                                            // Splits, trims and drops blanks: " a, ,b ,," becomes
                                            // ["a", "b"].
                                            operations = opString.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                                                .Select(op => op.Trim())
                                                .Where(op => !string.IsNullOrWhiteSpace(op))
                                                .ToArray();
                                        }
                                    }
                                    osInfoEntries.Add(new AppStartRegInfoModel(nameValue.ToString(), versionValue.ToString(), processId, bitnessValue.ToString(), timestampUtc, operations));
                                }
                            }
                            catch (Exception ex)
                            {
                                Log.Error(ex);
                            }
                        }
                    }
                }
                return osInfoEntries;
            }
        }

        /// <summary>
        /// Virtual for testability in stubbing out the EventLog
        /// </summary>
        protected virtual List<EventLogApplicationErrorModel> GetEventLogs()
        {
            // Selects event ID 1000 records from the "Application Error" provider in the
            // Application log.
            string query = "*[System/EventID=1000 and System/Provider/@Name=\"Application Error\"]";
            var eventLogQuery = new EventLogQuery("Application", PathType.LogName, query);
            var osInfoEvents = new List<EventLogApplicationErrorModel>();

            using (var eventReader = new EventLogReader(eventLogQuery))
            {
                // Reads every matching record one at a time, disposing each one after use.
                for (EventRecord eventRecord = eventReader.ReadEvent(); eventRecord != null; eventRecord = eventReader.ReadEvent())
                {
                    using (eventRecord)
                    {
                        // Records with fewer than 13 properties are skipped before the model is
                        // built from them.
                        if (eventRecord.Properties.Count >= 13)
                        {
                            osInfoEvents.Add(new EventLogApplicationErrorModel(eventRecord));
                        }
                    }
                }
            }

            // Newest first, so the matching loop in LogAndClearOrphanedProcesses finds the latest
            // crash record first.
            return osInfoEvents.OrderByDescending(log => log.LogTimestamp).ToList();
        }

        /// <summary>
        /// Sorts entries oldest first and clears the surplus over MaxRegEntryCount. With 18
        /// entries, entriesToClear is 3 and the three oldest are deleted. With 15 or fewer, the
        /// count is zero or negative and nothing is deleted. Failures are logged so that recording
        /// can go on.
        /// </summary>
        protected virtual void ClearExcessRegistryEntries()
        {
            try
            {
                var regOsInfoEntries = GetAppStartInfoEntries().OrderBy(entry => entry.Timestamp).ToList();
                int entriesToClear = regOsInfoEntries.Count - MaxRegEntryCount;
                for (int i = 0; i < entriesToClear; i++)
                {
                    var entry = regOsInfoEntries[i];
                    ClearAppStartInfo(entry.ProcessID);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
    }
}
