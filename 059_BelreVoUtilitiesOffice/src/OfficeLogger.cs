/*
 * Gives the Office code one static entry point for logging, with every method forwarding to a
 * single shared OfficeLoggerImpl. That object is a Logger configured with Office-specific names
 * for its source file, error and timing events and failsafe log. Debug, Info, Warn and Error each
 * come in a message-plus-optional-exception form and an exception-only form, and both pass caller
 * file, line and member through. Warn and Error also have a form that takes an explicit stack
 * level instead of caller information. Usage and LogTiming forward usage and timing events
 * unchanged.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{

    public static class OfficeLogger
    {
        /// <summary>
        /// One instance is shared by all static methods and created when the class is first used.
        /// </summary>
        private static OfficeLoggerImpl _logger = new OfficeLoggerImpl();

        /// <summary>
        /// Subtracted from the stackTraceLevel argument of the Warn and Error overloads that take
        /// one, so CallingRoutineStackFrame (4) passed there becomes 1.
        /// </summary>
        public const int DefaultStackTraceBackLevel = 3;
        public const int CallingRoutineStackFrame = 4;

        /// <summary>
        /// NoInlining keeps each of these methods as its own stack frame, so the frame count
        /// between a caller and the Logger stays fixed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Usage(string eventName, Dictionary<string, string> usageDetails)
        {
            _logger.LogUsage(eventName, usageDetails);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogTiming(string eventName,
                                        float elapsedTimeInSeconds,
                                        string applicationName,
                                        string applicationVersion,
                                        Dictionary<string, string> props = null,
                                        string usageEventName = null)
        {
            _logger.LogTiming(eventName, elapsedTimeInSeconds, applicationName, applicationVersion, props, usageEventName);
        }

        /// <summary>
        /// callerFile, callerLine and callerMember are filled in from the call site when left out,
        /// and the stack offset passed is 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Debug, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Debug(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Debug, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]        
        public static void Info(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Info, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Info(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Info, null, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Warn, message, ex, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Warn, null, ex, 0, callerFile, callerLine, callerMember);
        }

        /// <summary>
        /// Passes no exception and no caller information. Instead, stackTraceLevel minus 3 is
        /// handed to the Logger, so 5 becomes 2 and a value below 3 goes through as a negative
        /// number.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Warn(string message, int stackTraceLevel)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Warn, message, null, stackTraceLevel-DefaultStackTraceBackLevel, null, 0, null);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {            
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Error, message, ex, 0, callerFile, callerLine, callerMember);
        }

        /// <summary>
        /// Uses the same offset as the Warn overload above, so a stackTraceLevel of 4 reaches the
        /// Logger as 1.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(string message, int stackTraceLevel)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Error, message, null, stackTraceLevel-DefaultStackTraceBackLevel, null, 0, null);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Error(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            _logger.Write(AtlasLoggingLevel.AtlasLoggingLevel_Error, null, ex, 0, callerFile, callerLine, callerMember);
        }
    }

    /// <summary>
    /// Only overrides Logger settings: inner exceptions on, repeated errors off, a newline as
    /// exception delimiter, and fixed names for the source file, error event, timing event and
    /// failsafe log file.
    /// </summary>
    class OfficeLoggerImpl : Logger
    {
        protected override bool LogInnerExceptions
        {
            get { return true; }
        }

        protected override bool LogRepeatedErrors
        {
            get { return false; }
        }

        protected override string ExceptionDelimiter
        {
            get { return "\n"; }
        }

        protected override string SourceFilename
        {
            get { return "OfficeUtilities"; }
        }

        protected override string ErrorEventName
        {
            get { return "OfficeError"; }
        }

        protected override string FailsafeLog
        {
            get { return "OfficeFailsafeLog.log"; }
        }

        protected override string TimingEventName
        {
            get { return "OfficeTiming"; }
        }

    }
}
