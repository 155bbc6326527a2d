/*
 * Logging helpers. Every message goes to TPLogger, and it is also echoed to the caller-supplied
 * ILogger held in the static Logger field, when one is set.
 */
using System;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Widgets
{
    public static class Utilities
    {
        #region Delegates

        /// <summary>
        /// Shared by all callers in the process; leaving it null makes WriteMessage a silent no-op.
        /// </summary>
        public static ILogger Logger;

        public interface ILogger
        {
            void WriteMessage(string message);
        }

        #endregion
        #region Methods
        public static void WriteMessage (string message)
        {
            if (Logger == null)
            {
                return;
            }

            // A newline is appended to each message, so the sink receives one line per call.
            Logger.WriteMessage(message + "\n");
        }

        public static void LogMessage(string message)
        {
            TPLogger.Info(message);
            WriteMessage(message);
        }

        public static void LogError(string message)
        {
            // Passes a null exception, so only the message text reaches the sink.
            LogError(message, null);
        }

        public static void LogError(Exception ex)
        {
            // The empty message is skipped by the IsNullOrEmpty check, so only ex.Message is
            // echoed.
            LogError("", ex);
        }

        public static void LogError(string message, Exception ex)
        {
            // TPLogger always receives the call, even when both the message and the exception text
            // are empty.
            TPLogger.Error(message, ex);

            if (!string.IsNullOrEmpty(message))
            {
                WriteMessage(message);
            }

            if (ex != null && !string.IsNullOrEmpty(ex.Message))
            {
                WriteMessage(ex.Message);
            }
        }
        #endregion
    }
}
