/*
 * Sends all sidebar logging through a single static TPLoggerImpl. For each of the four levels
 * there is a message overload and an exception-only overload, and both hand the caller's file,
 * line and member to Write. Usage and timing events are first wrapped in a UsageEvent or
 * TimedUsageEvent payload. GetUsageEntries hands the recorded events back as UsageEntry objects.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.Interop.AtlasLogging;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Static entry point for the sidebar's logging; every call goes through one shared
    /// TPLoggerImpl instance.
    /// </summary>
    public static class TPLogger
    {
        /// <summary>
        /// Built once, when the type is first used, and shared by every call below.
        /// </summary>
        private static readonly TPLoggerImpl _logger = new TPLoggerImpl();

        /// <summary>
        /// The compiler fills the Caller parameters at each call site, so TPLogger.Error(e) inside
        /// AddWindowForDMHotkeys passes that method's name and source line; NoInlining keeps each
        /// of these methods as its own stack frame.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            // Every overload passes the same 0 as the fourth argument; only the level, the message
            // and the exception differ.
            _logger.Write(AtlasLoggingLevel.Debug, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            // The exception-only overloads pass null as the message, so Write gets just the
            // exception.
            _logger.Write(AtlasLoggingLevel.Debug, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Info(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Info, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Info(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Info, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Warn, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Warn, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Error, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.Error, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogSidebarEvent(string eventName, Dictionary<string, string> properties = null)
        {
            // The event name, for instance "CoiAction." plus an action ID, and the optional
            // properties go into the payload; App and AppVersion stay null as built here.
            _logger.LogSidebarEvent(new UsageEvent(eventName, properties));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogSidebarTimingEvent(string eventName, float timing, Dictionary<string, string> properties = null)
        {
            // Same as LogSidebarEvent, with the timing carried in the payload as well.
            _logger.LogSidebarTimingEvent(new TimedUsageEvent(eventName, timing, properties));
        }

        public static void WriteToVisualStudio(string message)
        {
            _logger.WriteToVisualStudio(message);
        }

        /// <summary>
        /// The usage and timing events logged in this process, oldest first.
        /// </summary>
        public static List<UsageEntry> GetUsageEntries()
        {
            // Called on the type, not on the shared _logger instance.
            return TPLoggerImpl.GetUsageEntries();
        }
    }

    /// <summary>
    /// Payload for a usage event; Event is left out of JSON.
    /// </summary>
    class UsageEvent
    {
        /// <summary>
        /// Properties may be null; the dictionary is stored as given.
        /// </summary>
        public UsageEvent(string id, Dictionary<string, string> properties = null)
        {
            Event = id;
            Properties = properties;
        }

        /// <summary>
        /// With this attribute, Json.NET leaves the name out of the JSON text; Properties, App and
        /// AppVersion are written, plus Timing for a timed event.
        /// </summary>
        [JsonIgnore]
        public string Event { get; set; }

        public Dictionary<string, string> Properties { get; set; }
        public string App { get; set; }
        public string AppVersion { get; set; }
    }

    /// <summary>
    /// A usage event plus its duration in seconds.
    /// </summary>
    class TimedUsageEvent : UsageEvent
    {
        /// <summary>
        /// Timing is a float in seconds, as StartupTiming.LoadTime is.
        /// </summary>
        public TimedUsageEvent(string id, float timing, Dictionary<string, string> properties = null)
            : base(id, properties)
        {
            Timing = timing;
        }

        public float Timing { get; set; }
    }

    /// <summary>
    /// One logged usage event as the debug tab shows it: its name, its properties as "key:value"
    /// lines, and its timing for a timing event.
    /// </summary>
    public class UsageEntry
    {
        public UsageEntry(string name, string properties, float? timing)
        {
            // Stamped with local time when the entry is built; the caller cannot pass a time.
            Time = DateTime.Now;
            Name = name;
            Properties = properties;
            Timing = timing;
        }

        public DateTime Time { get; }
        public string Name { get; }
        public string Properties { get; }
        /// <summary>
        /// Null for a plain usage event, set for a timing event.
        /// </summary>
        public float? Timing { get; }
    }
}
