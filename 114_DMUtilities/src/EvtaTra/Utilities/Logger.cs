/*
 * Static logging facade that forwards every error, info, debug and warning call to one
 * RalroMexLogger instance, along with a level, a message, an optional exception and a stack
 * offset. Some overloads take caller file, line and member from compiler attributes and pass
 * offset 0. Others take an explicit stack trace level and rebase it by subtracting
 * DefaultStackTraceBackLevel. The usage and timing methods look up the Office application name and
 * version and add an ActionID property where one is given. The string-based ones catch their own
 * failures and report them through LogError instead of throwing.
 */
using DMUtilities;
using DMUtilities.Models;
using BelreVo.Utilities.Office;
using BelreVo.Interop.AtlasLogging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using BelreVo.Utilities.Atlas;
using static GlobalExtensions;

namespace EvtaTra.Utilities
{
    public static class Logger
    {
        /// <summary>
        /// A stackTraceLevel equal to this value is passed on as offset 0, the same offset the
        /// caller-info overloads use; a level of 5, for example, becomes offset 2.
        /// </summary>
        public const int DefaultStackTraceBackLevel = 3;
        /// <summary>
        /// Level used when logging on behalf of a calling routine; LogErrorWithPartialStackTrace
        /// adds one for the extra frame of its own LogError call, giving level 5 and offset 2.
        /// </summary>
        public const int CallingRoutineStackFrame = 4;
        private const string UsageCoiEventName = "CoiEvent";
        /// <summary>
        /// Created once at type initialization and shared by every method here; all writes and all
        /// usage and timing events go through it.
        /// </summary>
        static BelreVo.Utilities.Atlas.Logger LoggerImpl = new RalroMexLogger();

        /// <summary>
        /// NoInlining keeps each logging method as its own stack frame, so the fixed frame counts
        /// used for the stack offsets stay correct.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogError(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            LoggerImpl.Write(AtlasLoggingLevel.ErrorLevel, message, ex, 0, callerFile, callerLine, callerMember);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogError(string message, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.ErrorLevel, message, null, stackTraceLevel - DefaultStackTraceBackLevel);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogError(Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            LoggerImpl.Write(AtlasLoggingLevel.ErrorLevel, "", ex, 0, callerFile, callerLine, callerMember);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogError(string message, Exception ex, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.ErrorLevel, message, ex, stackTraceLevel - DefaultStackTraceBackLevel);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogError(Exception ex, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.ErrorLevel, "", ex, stackTraceLevel - DefaultStackTraceBackLevel);
        }

        /// <summary>
        /// Logs an occurence of an error by creating an auto-generated message with parts of the stack trace for debugging
        /// </summary>
        /// <param name="caller">Outerpart of the stack trace (generally the caller)</param>
        /// <param name="ex">Exception to be traced</param>
        /// <param name="stackTraceLevel">How deep the stack trace should go</param>        
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogErrorWithPartialStackTrace(string caller, Exception ex, int stackTraceLevel)
        {
            try
            {
                // Takes the innermost stackTraceLevel calls from the exception and joins them with
                // spaces into the message text.
                var stackList = ex.GetInnerMostCalls(stackTraceLevel);
                var stack = string.Join(" ", stackList);

                LogError($"{caller}: Exception stack '{stack}'...:", ex, CallingRoutineStackFrame + 1);
            }
            catch (Exception errorInErrorX)
            {
                // If building the message fails, the original exception and the secondary one are
                // each logged as separate entries, so neither is lost.
                Logger.LogError(ex);
                Logger.LogError(errorInErrorX);
            }
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogInfo(string message, Exception ex = null, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            LoggerImpl.Write(AtlasLoggingLevel.InfoLevel, message, ex, 0, callerFile, callerLine, callerMember);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogInfo(string message, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.InfoLevel, message, null, stackTraceLevel - DefaultStackTraceBackLevel);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogInfo(string message, int indentLevel, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.InfoLevel, message, null, stackTraceLevel - DefaultStackTraceBackLevel);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogDebug(string message, Exception ex = null, int stackTraceLevel = DefaultStackTraceBackLevel, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            // Unlike the other caller-info overloads, this one also rebases stackTraceLevel, which
            // defaults to DefaultStackTraceBackLevel and so gives offset 0 when omitted.
            LoggerImpl.Write(AtlasLoggingLevel.DebugLevel, message, ex, stackTraceLevel - DefaultStackTraceBackLevel, callerFile, callerLine, callerMember);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogDebug(string message, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.DebugLevel, message, null, stackTraceLevel - DefaultStackTraceBackLevel);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogWarning(string message, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            LoggerImpl.Write(AtlasLoggingLevel.WarningLevel, message, null, 0, callerFile, callerLine, callerMember);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogWarning(string message, int stackTraceLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.WarningLevel, message, null, stackTraceLevel - DefaultStackTraceBackLevel);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogWarning(string message, Exception ex, int stackTraceLevel = DefaultStackTraceBackLevel)
        {
            LoggerImpl.Write(AtlasLoggingLevel.WarningLevel, message, ex, stackTraceLevel - DefaultStackTraceBackLevel);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void LogNotSupported(bool shouldThrow = false)
        {
            // Logged with a fixed offset of 1 rather than with caller info; the exception is
            // thrown only after the warning has been written.
            LoggerImpl.Write(AtlasLoggingLevel.WarningLevel, "Method not implemented yet.", null, 1);

            if (shouldThrow) throw new NotImplementedException();
        }





        public static void LogUsage(string usageTypeName, string applicationName, string applicationVersion, string[] propNames, string[] propValues)
        {
            // Names and values are paired by position; failures from the logger call itself are
            // not caught in this overload.
            LoggerImpl.LogUsageWithApplicationInformation(usageTypeName, applicationName, applicationVersion, ConvertNameValuePairsToDict(propNames, propValues));
        }

        public static void LogUsage(string usageTypeName, string[] propNames, string[] propValues)
        {
            try
            {
                //we allow this to throw since a failure here indicates either a programming error or an Atlas containment failure.

                if (usageTypeName == null)
                    throw new ArgumentNullException("usageTypeName");

                // Whitespace-only names count as blank; both argument exceptions are caught below,
                // so they reach the caller only as an error log entry.
                if (usageTypeName.Trim() == "")
                    throw new ArgumentException("usageTypeName cannot be blank");

                // Throws InvalidOperationException when no Office information is available, and
                // the catch below turns that into an error log entry.
                OfficeAppInfo officeAppInfo = GetOfficeAppInfo();

                LogUsage(usageTypeName, officeAppInfo.Name, officeAppInfo.Version, propNames, propValues);
            }
            catch (Exception ex)
            { Logger.LogError("Failed to log usage for " + usageTypeName, ex); }
        }

        public static void LogActionIdAsUsage(string actionId, Dictionary<string, string> props = null)
        {
            try
            {
                //we allow this to throw since a failure here indicates either a programming error or an Atlas containment failure.

                if (actionId == null)
                    throw new ArgumentNullException(nameof(actionId));

                if (actionId.Trim() == "")
                    throw new ArgumentException("actionId cannot be blank");

                OfficeAppInfo officeAppInfo = GetOfficeAppInfo();

                // A null dictionary is replaced by a new one, but a dictionary passed in is
                // modified in place, and any ActionID entry it already holds is overwritten.
                props = props ?? new Dictionary<string, string>();
                props["ActionID"] = actionId;

                // Every action id is sent under the single event name CoiEvent, with the id
                // carried in the ActionID property.
                LoggerImpl.LogUsageWithApplicationInformation(UsageCoiEventName, officeAppInfo.Name, officeAppInfo.Version, props);
            }
            catch (Exception ex)
            { Logger.LogError("Failed to log usage for " + actionId, ex); }
        }

        public static void LogActionIdAsUsage(ActionId actionId, Dictionary<string, string> props = null)
        {
            // Uses actionId.ToString() as the id, so the string overload's checks and error
            // handling apply.
            LogActionIdAsUsage(actionId.ToString(), props);
        }


        public static void LogUsageAction(IUsageAction usageAction)
        {
            // Each property dictionary becomes a separate usage event with the same action id; an
            // empty sequence logs nothing, and a failure in BuildUsageProps is not caught here.
            var usageProps = usageAction.BuildUsageProps();

            foreach (var prop in usageProps)
            {
                LogActionIdAsUsage(usageAction.ActionId, prop);
            }
        }



        public static void LogTiming(string operation, float time, string appName, string appVersion, string actionId, Dictionary<string, string> props = null)
        {
            try
            {
                if (props == null)
                    props = new Dictionary<string, string>();

                // A null or empty actionId leaves any ActionID already in props as it was; a
                // dictionary passed in is modified in place, as in the usage methods.
                if (!String.IsNullOrEmpty(actionId))
                    props["ActionID"] = actionId;

                LoggerImpl.LogTiming(operation, time, appName, appVersion, props);
            }
            catch (Exception ex)
            {
                LogError("Failed to log timing", ex);
            }
        }

        public static void LogTiming(string operation, float time, string actionId = null, Dictionary<string, string> props = null)
        {
            try
            {
                string appName = string.Empty;
                string officeVersion = string.Empty;

                // When no Office info is returned, the name and version stay empty strings instead
                // of causing a failure.
                OfficeAppInfo officeAppInfo = Globals.OfficeApplication.GetOfficeAppInfo();
                if (officeAppInfo != null)
                {
                    appName = officeAppInfo.Name;
                    officeVersion = officeAppInfo.Version;
                }

                Logger.LogTiming(operation, time, appName, officeVersion, actionId, props);
            }
            catch (Exception ex)
            {
                LogError("Failed to log timing", ex);
                // The second entry records the operation and the action id, which the first entry
                // does not include.
                LogError("Failed to log timing during the following operation: " + operation + ". ActionId: " + actionId);
            }
        }


        private static Dictionary<string, string> ConvertNameValuePairsToDict(IList<string> propNames, IList<string> propValues)
        {
            try
            {
                var props = new Dictionary<string, string>();
                // Pairs only up to the shorter list: 3 names and 2 values give 2 entries, and the
                // third name is dropped.
                for (int i = 0, e = Math.Min(propNames.Count, propValues.Count); i < e; ++i)
                {
                    // A repeated name makes Add throw, and null lists throw too; in either case
                    // the catch returns an empty dictionary, so every pair is dropped, not just
                    // the bad one.
                    props.Add(propNames[i], propValues[i]);
                }

                return props;
            }
            catch (Exception)
            {
                return new Dictionary<string, string>();
            }
        }


        private static OfficeAppInfo GetOfficeAppInfo()
        {
            //attempt to log any issues with officeAppInfo
            OfficeAppInfo officeAppInfo = Globals.OfficeApplication?.GetOfficeAppInfo();

            // Callers depend on this throw to reach their own catch blocks, where the failure is
            // logged.
            if (officeAppInfo == null)
                throw new System.InvalidOperationException("No active office information available");

            return officeAppInfo;
        }

        /// <summary>
        /// Gives the base logger the event names DMError and DMTiming, turns off LogRepeatedErrors,
        /// and makes WriteToVisualStudio do nothing.
        /// </summary>
        private class RalroMexLogger : OfficeErrorsToClpLogger
        {
            protected override string ErrorEventName { get { return "DMError"; } }

            protected override string TimingEventName { get { return "DMTiming"; } }

            protected override bool LogRepeatedErrors { get { return false; } }

            public override void WriteToVisualStudio(string msg) { }
        }
    }
}
