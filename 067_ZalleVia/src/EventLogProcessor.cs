#region Using Directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.Caching;
using System.Collections.Specialized;

using BelreVo.Utilities.Atlas;

#endregion

namespace ZalleVia
{
    public abstract class EventLogProcessor
    {
        /// <summary>
        /// The order matters: HandleEntry stops at the first processor that returns true, so each
        /// entry is logged at most once.
        /// </summary>
        private static List<EventLogProcessor> _processors = new List<EventLogProcessor>
            {
                new OfficeCrashEventProcessor(),
                new AlvatecCrashEventProcessor(),
                new OutlookBlacklistEventProcessor()
            };
        // Caching lets us check what we're working on and avoid duplicating work we've already done
        private static readonly MemoryCache LoggedFields = new MemoryCache("LoggedFields", new NameValueCollection
            {
                { "CacheMemoryLimitMegabytes", "1" },
            });
        private static CacheItemPolicy CachePolicy = new CacheItemPolicy { SlidingExpiration = TimeSpan.FromMinutes(15) };
        /// <summary>
        /// Static and never reset, so DuplicateEventLog is sent only once per process.
        /// </summary>
        private static bool HaveReportedDuplicateLogEvent;

        internal static void HandleEntry(EventLogEntry entry)
        {
            foreach (var processor in _processors)
            {
                if (processor.Process(entry))
                {
                    break;
                }
            }
        }

        public abstract bool Process(EventLogEntry entry);

        /// <summary>
        /// Converts and returns 'Major.Minor' from 'Major.Minor.??' or the given string otherwise
        /// </summary>
        protected static string GetShortVersion(string fullAppVersion)
        {
            try
            {
                Version fullVersion = Version.Parse(fullAppVersion);
                return string.Format("{0}.{1}", fullVersion.Major, fullVersion.Minor);
            }
            catch (Exception ex)
            {
                Log.Error("Parse failure with version string \"" + fullAppVersion + "\"", ex);
                return fullAppVersion;
            }
        }

        protected static void WriteEventToUsageLog(string usageLogEntryName, Dictionary<string,string> logFields)
        {
            Log.Usage(usageLogEntryName, logFields);
        } 

        protected static Dictionary<string,string> EventTimeProps(EventLogEntry entry)
        {
            try
            {
                return new Dictionary<string, string>
                {
                    {"eventLogIndex", entry.Index.ToString()},
                    {"eventLogTimeGenerated", entry.TimeGenerated.ToString("u")},
                    {"eventLogTimeWritten", entry.TimeWritten.ToString("u")},
                    {"zalleViaLocalNow", DateTime.Now.ToString("u")},
                };
            }
            catch
            {
                // catch-{} for the off chance that this function blows something up.  We're calling this
                // from within this contextless execution code, so there's no atlas log function being built-in
                // to our exception handling structures (and I don't want to get too fancy here)
                return new Dictionary<string, string>();                
            }
        }

        protected static bool SeemsLikeWeAlreadyLoggedThis(EventLogEntry entry)
        {
            try
            {
                var key = entry.Index.ToString();
                // caching so we don't do the same stuff over-and-over if the event log is written
                // many times and this process runs many times.  The Eventlog.EntryWritten event is called
                // many times per incident, apparently.
                // Old log events will continue to trigger us, so automatically expire them from the cache
                // so we don't run out of space for caching.
                if (LoggedFields.Add(new CacheItem(key, key), CachePolicy))
                {
                    return false;
                }
                if (!HaveReportedDuplicateLogEvent)
                {
                    var fields = EventTimeProps(entry);
                    WriteEventToUsageLog("DuplicateEventLog", fields);
                    HaveReportedDuplicateLogEvent = true;
                }
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                // If the cache fails, the entry is treated as new, so the event may be logged
                // twice rather than lost.
                return false;
            }
        }
    }
}
