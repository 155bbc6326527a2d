#region Using Directives

using System;
using System.Diagnostics;
using System.Windows;

using BelreVo.Utilities.Atlas;

#endregion

namespace ZalleVia
{
    public class EventLogSpyer : IDisposable
    {
        private const string LogName = "Application";
        /// <summary>
        /// Read once, when the type is first used, so changing the setting later has no effect on
        /// this process.
        /// </summary>
        private static TimeSpan EventLogNotificationMaxTimeInterval = new TimeSpan(0, 0, Settings.EventLogNotificationMaxDelayInSeconds);
        private static EventLogSpyer _singleton = null;

        // our locker
        private static readonly object _instanceLifetimeLock = new object();

        private EventLog _eventLog;
        private EntryWrittenEventHandler _entryHandler;
        private int _numberOfAuthorizedFailures = 3;

        private EventLogSpyer()
        {
            _eventLog = new EventLog(LogName); // names are in langauge displayed in Event Viewer; we can't localize
            _entryHandler = EventLogEntryWritten;
            _eventLog.EntryWritten += _entryHandler;
            _eventLog.EnableRaisingEvents = true;
        }

        /// <summary>
        /// Returns null while listening is turned off. Dispose does not clear _singleton, so once
        /// listening is turned back on, the instance that was disposed is returned and is not
        /// recreated.
        /// </summary>
        public static EventLogSpyer Instance()
        {
            lock (_instanceLifetimeLock)
            {
                // check if we want to disable it from going forward
                // this is above the _singleton null check so the spyer is shutdown if it was running, else not started if not running
                if (Settings.DisableListenOutlookEventLog)
                {
                    if (_singleton != null)
                    {
                        _singleton.Dispose();
                    }

                    return null;
                }

                // else, set up on this thread
                if (_singleton == null) 
                {
                    _singleton = new EventLogSpyer();
                }
                return _singleton;
            }
        }

        private void EventLogEntryWritten(object sender, EntryWrittenEventArgs e)
        {
            try
            {
                EventLogEntry entry = e.Entry;
                if (ShouldBeProcessed(entry))
                {
                    EventLogProcessor.HandleEntry(entry);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message);
                lock (_instanceLifetimeLock)
                {
                    // Three handler exceptions stop the listener for good, which keeps a bad log
                    // from flooding the error log.
                    if (--_numberOfAuthorizedFailures < 1)
                    {
                        Dispose();
                        // in case someone blows up this object - we'll keep it from spamming the logger if something does go wrong here
                        // and we can't parse the event log
                    }
                }
            }
        }

        private bool ShouldBeProcessed(EventLogEntry entry)
        {
            // Only entries written within the configured delay are handled, so older entries that
            // are raised again are ignored.
            return entry != null && DateTime.Now - entry.TimeWritten < EventLogNotificationMaxTimeInterval;
        }

        #region IDisposable

        public void Dispose()
        {
            lock (_instanceLifetimeLock)
            {
                // Can be called more than once. Unhooking the handler before disposing means no
                // callbacks arrive afterwards.
                if (_eventLog != null)
                {
                    _eventLog.EnableRaisingEvents = false;
                    _eventLog.EntryWritten -= _entryHandler;
                    _eventLog.Dispose();
                    _eventLog = null;
                }
            }
        }

        #endregion IDisposable
    }
}
