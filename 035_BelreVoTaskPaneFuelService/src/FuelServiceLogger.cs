/*
 * Routes log messages and usage events for the fuel service through one shared
 * FuelServiceLoggerImpl, which derives from the Atlas Logger and fixes its settings. Each Debug,
 * Info, Warn and Error overload forwards its level, message, exception and the compiler-filled
 * caller file, line and member to Write. Sidebar events are wrapped in UsageEvent or
 * TimedUsageEvent objects and handed to the implementation, which turns them into a string
 * dictionary or a timing call. Exceptions raised while building or sending those events are caught
 * and dropped, so the event methods do not pass them back to the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using BelreVo.Utilities.Atlas;
using WinApi = BelreVo.Utilities.Atlas.WinApi;
using Newtonsoft.Json;
using BelreVo.Interop.AtlasLogging;

namespace BelreVo.TaskPane.FuelService
{
    public static class FuelServiceLogger
    {
        /// <summary>
        /// Single instance shared by every static method, created when the class is first used.
        /// </summary>
        private static FuelServiceLoggerImpl _logger = new FuelServiceLoggerImpl();

        /// <summary>
        /// NoInlining keeps each wrapper as its own stack frame. The compiler fills in the Caller
        /// attributes at each call site, so callers should not pass them.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_DEBUG, message, ex, 0, callerFile, callerLine, callerMember);
        }

        /// <summary>
        /// Exception-only overload: sends a null message together with the exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_DEBUG, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Info(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_INFO, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Info(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_INFO, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_WARNING, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_WARNING, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_ERROR, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.ATLOG_ERROR, null, ex, 0, callerFile, callerLine, callerMember);
        }

        /// <summary>
        /// properties may be null. The event name becomes both the Event entry and part of the
        /// ActionID built in LogSidebarEvent.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogSidebarEvent(string eventName, Dictionary<string, string> properties = null)
        {
            _logger.LogSidebarEvent(new UsageEvent(eventName, properties));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogSidebarTimingEvent(string eventName, float timing, Dictionary<string, string> properties = null)
        {
            _logger.LogSidebarTimingEvent(new TimedUsageEvent(eventName, timing, properties));
        }

    }

    /// <summary>
    /// Carries a usage event name plus optional string properties. Neither constructor sets App or
    /// AppVersion, so they stay null unless assigned afterwards.
    /// </summary>
    class UsageEvent
    {
        public UsageEvent(string id, Dictionary<string, string> properties = null)
        {
            try
            {
                Event = id;
                Properties = properties;
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Left out of Newtonsoft JSON serialization. LogSidebarEvent copies the name into the
        /// Event and ActionID entries instead.
        /// </summary>
        [JsonIgnore]
        public string Event { get; set; }


        /// <summary>
        /// May be null. The caller's dictionary reference is stored as is.
        /// </summary>
        public Dictionary<string, string> Properties { get; set; }
        public string App { get; set; }
        public string AppVersion { get; set; }
    }

    class TimedUsageEvent : UsageEvent
    {
        public TimedUsageEvent(string id, float timing, Dictionary<string, string> properties = null)
            : base(id, properties)
        {
            Timing = timing;
        }

        public float Timing { get; set; }
    }

    /// <summary>
    /// Configures the Atlas Logger base through fixed override values and adds the two sidebar
    /// event methods used by FuelServiceLogger.
    /// </summary>
    class FuelServiceLoggerImpl : Logger
    {
        public FuelServiceLoggerImpl() { }
        /// <summary>
        /// Fixed values handed to the Logger base class, which defines their effects.
        /// </summary>
        protected override bool LogInnerExceptions { get { return true; } }
        protected override bool LogRepeatedErrors { get { return false; } }
        protected override string ExceptionDelimiter { get { return "\n"; } }
        protected override string SourceFilename { get { return "FuelService"; } }
        protected override string ErrorEventName { get { return "DMError"; } }
        protected override string FailsafeLog { get { return "FuelServiceFailsafeLog.log"; } }
        protected override string TimingEventName { get { return "SBTiming"; } }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void LogSidebarEvent(UsageEvent usageEvent)
        {
            try
            {
                // Builds the flat dictionary sent as the SBEvent usage record; e.g. Event "Open"
                // with App "A1" gives Event=Open, APP=A1, ActionID=FuelService.Open.
                var events = new Dictionary<string, string>();
                events["Event"] = usageEvent.Event;
                // APP is added only when App is non-empty.
                if (!string.IsNullOrEmpty(usageEvent.App)) events["APP"] = usageEvent.App;
                events["ActionID"] = "FuelService." + usageEvent.Event;
                // Properties are added with Add, so a key that already exists (Event, ActionID, or
                // APP when present) throws ArgumentException. The catch below then drops the whole
                // event without logging it.
                if (usageEvent.Properties != null)
                {
                    foreach (KeyValuePair<string, string> p in usageEvent.Properties)
                        events.Add(p.Key, p.Value);
                }

                LogUsage("SBEvent", events);
                WriteToVisualStudio("Usage event:" + usageEvent.Event);
            }
            catch (Exception) { }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void LogSidebarTimingEvent(TimedUsageEvent usageEvent)
        {
            try
            {
                // Event name, timing, App, AppVersion and Properties go straight to the base
                // LogTiming; App and AppVersion are null unless set on the event.
                LogTiming(usageEvent.Event, usageEvent.Timing, usageEvent.App, usageEvent.AppVersion, usageEvent.Properties, null);
            }
            catch (Exception) { }
        }

    }

}
