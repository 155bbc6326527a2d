/*
 * Writes log lines at four levels (Debug, Info, Warn, Error) through System.Diagnostics.Trace.
 * Every public method passes its level name, optional message and optional exception to one
 * formatter. That formatter joins them into a single line and hands it to Trace.WriteLine, so the
 * output appears in whatever trace listeners are configured.
 */
using System;
using System.Diagnostics;

namespace BelreVo.QRLib
{
    static class Logger
    {
        static void WriteToVisualStudio(string msg)
        {
            Trace.WriteLine(msg);
        }

        /// <summary>
        /// Builds "Level: " followed by the message and then the exception's ToString, with no
        /// separator between them. Either part may be null and is then skipped. For example,
        /// Error("x", ex) writes "Error: x" directly followed by the exception text.
        /// </summary>
        static void WriteToVisualStudio(string title, string message, Exception ex)
        {
            // Append message
            title += ": ";
            if (message != null)
                title += message;

            // Append exception
            if (ex != null)
                title += ex.ToString();

            // Write
            Trace.WriteLine(title);
        }

        public static void Debug(string message)
        {
            WriteToVisualStudio("Debug", message, null);
        }
        public static void Debug(Exception ex)
        {
            WriteToVisualStudio("Debug", null, ex);
        }
        public static void Debug(string message, Exception ex)
        {
            WriteToVisualStudio("Debug", message, ex);
        }

        public static void Info(string message)
        {
            WriteToVisualStudio("Info", message, null);
        }
        public static void Info(Exception ex)
        {
            WriteToVisualStudio("Info", null, ex);
        }
        public static void Info(string message, Exception ex)
        {
            WriteToVisualStudio("Info", message, ex);
        }

        public static void Warn(string message)
        {
            WriteToVisualStudio("Warn", message, null);
        }
        public static void Warn(Exception ex)
        {
            WriteToVisualStudio("Warn", null, ex);
        }
        public static void Warn(string message, Exception ex)
        {
            WriteToVisualStudio("Warn", message, ex);
        }

        public static void Error(string message)
        {
            WriteToVisualStudio("Error", message, null);
        }
        public static void Error(Exception ex)
        {
            WriteToVisualStudio("Error", null, ex);
        }
        public static void Error(string message, Exception ex)
        {
            WriteToVisualStudio("Error", message, ex);
        }
    }
}
