using System;
using System.Collections.Generic;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Utilities.Atlas;
using IoLog = BelreVo.Utilities.Atlas.Log;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// Static facade over the host logger; every call is dropped when InProductionCode is false.
    /// </summary>
    public static class AtlasLogger
    {
        /// <summary>
        /// Mutable public static with no synchronization; setting it to false silences all logging
        /// below process-wide.
        /// </summary>
        public static bool InProductionCode = true;

        /// <summary>
        /// Log to debug output within Visual Studio for debugging purposes.
        /// </summary>
        /// <param name="msg"></param>
        public static void WriteToVisualStudio(string msg)
        {
            // The guard returns when not in production, so Visual Studio output appears only while
            // InProductionCode is true.
            if (!InProductionCode)
                return;
            IoLog.WriteToVisualStudio(msg);
        }

        /// <summary>
        /// Send usage events to central logging systems
        /// </summary>
        /// <param name="productName">The name of the product responsible for sending the event</param>
        /// <param name="eventProps">A key value pair of custom data to send along with the event.</param>
        public static void Usage(string productName, Dictionary<string, string> eventProps)
        {
            if (!InProductionCode)
                return;
            IoLog.Usage(productName, eventProps);
        }

        public static void LogTiming(string eventName, float elapsedTimeInSeconds, string applicationName, string applicationVersion, string usageEventName = null)
        {
            if (!InProductionCode)
                return;
            IoLog.LogTiming(eventName, elapsedTimeInSeconds, applicationName, applicationVersion, usageEventName);
        }

        /// <summary>
        /// Put log messages into the Atlas logging system.
        /// </summary>
        /// <param name="level">what level does this message exist within?</param>
        /// <param name="sourceFile">what file created this message?</param>
        /// <param name="lineNumber">what line emitted this message?</param>
        /// <param name="message">the actual content of the log message</param>
        public static void LogMessage(AtlasLoggingLevel level, string sourceFile, int lineNumber, string message)
        {
            if (!InProductionCode)
                return;
            IoLog.LogMessage(level, sourceFile, lineNumber, message);
        }

        public static void Debug(string message)
        {
            if (!InProductionCode)
                return;
            IoLog.Debug(message);
        }

        public static void Debug(System.Exception ex)
        {
            if (!InProductionCode)
                return;
            IoLog.Debug(ex);
        }

        public static void Debug(String message, System.Exception ex)
        {
            if (!InProductionCode)
                return;
            IoLog.Debug(message, ex);
        }

        /// <summary>
        /// Info, Warn and Error go through Log, while Debug and the methods above go through IoLog.
        /// </summary>
        public static void Info(String message)
        {
            if (!InProductionCode)
                return;
            Log.Info(message);
        }

        public static void Info(System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Info(ex);
        }

        public static void Info(String message, System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Info(message, ex);
        }

        public static void Warn(String message)
        {
            if (!InProductionCode)
                return;
            Log.Warn(message);
        }

        public static void Warn(System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Warn(ex);
        }

        public static void Warn(String message, System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Warn(message, ex);
        }

        public static void Error(String message)
        {
            if (!InProductionCode)
                return;
            Log.Error(message);
        }

        public static void Error(System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Error(ex);
        }

        public static void Error(String message, System.Exception ex)
        {
            if (!InProductionCode)
                return;
            Log.Error(message, ex);
        }

    }
}
