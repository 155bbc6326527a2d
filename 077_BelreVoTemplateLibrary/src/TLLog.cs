/*
 * Logging helpers for the template library that add the [TL] prefix to messages passed to the
 * shared Log, plus an error path that also shows the user a dialog.
 */
using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TemplateLibrary
{
    internal class TLLog
    {
        private const string Prefix = "[TL]";

        /// <summary>
        /// The dialog shows only the plain message; the HResult in hex and the exception source are
        /// added afterwards, only for the log entry.
        /// </summary>
        public static void DisplayErrorMsg(string message, Exception ex = null)
        {
            CustomDialog.ShowDialog("BelreVo", message, null, IconType.None, 0, 0, true, false, true, IntPtr.Zero, false);
            if (ex != null)
            {
                message += $"\nErrorCode: 0x{ex.HResult:X} From:'{ex.Source}'";
            }

            Error(message, ex);
        }

        /// <summary>
        /// Writes at debug level, exactly as Debug does.
        /// </summary>
        public static void TraceMsg(string message, Exception ex = null)
		{
            Log.Debug(Prefix + " " + message, ex);
        }

        public static void Error(string message, Exception ex = null)
        {
            Log.Error(Prefix + " " + message, ex);
        }

        public static void Warn(string message, Exception ex = null)
        {
            Log.Warn(Prefix + " " + message, ex);
        }

        public static void Info(string message, Exception ex = null)
        {
            Log.Info(Prefix + " " + message, ex);
        }

        public static void Debug(string message, Exception ex = null)
        {
            Log.Debug(Prefix + " " + message, ex);
        }
    }
}
