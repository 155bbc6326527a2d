/*
 * Formats log messages with a level prefix and writes them to System.Diagnostics.Trace, so the
 * output reaches whatever trace listeners are attached, such as the debugger output window. Every
 * public level method goes through the three-argument writer, and no filtering by level happens.
 */
using System;

namespace BelreVo.QRLib
{
	static class Logger
	{
		private static void WriteToVisualStudio(string msg)
		{
			System.Diagnostics.Trace.WriteLine(msg);
		}

		/// <summary>
		/// Builds one line from the title, a colon, the message and then the exception text with no
		/// separator, so Error("failed", ex) yields "Error: failed" directly followed by
		/// ex.ToString(). A null message or exception part is just left out.
		/// </summary>
		private static void WriteToVisualStudio(string title, string message, Exception ex)
		{
			title += ": ";

			if (message != null)
			{
				title += message;
			}

			if (ex != null)
			{
				title += ex.ToString();
			}

			System.Diagnostics.Trace.WriteLine(title);
		}
		public static void Debug(string message) { WriteToVisualStudio("Debug", message, null); }
		public static void Debug(Exception ex) { WriteToVisualStudio("Debug", null, ex); }
		public static void Debug(string message, Exception ex) { WriteToVisualStudio("Debug", message, ex); }

		public static void Info(string message) { WriteToVisualStudio("Info", message, null); }
		public static void Info(Exception ex) { WriteToVisualStudio("Info", null, ex); }
		public static void Info(string message, Exception ex) { WriteToVisualStudio("Info", message, ex); }

		public static void Warn(string message) { WriteToVisualStudio("Warn", message, null); }
		public static void Warn(Exception ex) { WriteToVisualStudio("Warn", null, ex); }
		public static void Warn(string message, Exception ex) { WriteToVisualStudio("Warn", message, ex); }

		public static void Error(string message) { WriteToVisualStudio("Error", message, null); }
		public static void Error(Exception ex) { WriteToVisualStudio("Error", null, ex); }
		public static void Error(string message, Exception ex) { WriteToVisualStudio("Error", message, ex); }
	}
}
