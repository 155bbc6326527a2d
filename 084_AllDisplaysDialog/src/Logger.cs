/*
 * Formats log messages and forwards them to a COM logging object, writing to debug output instead
 * when that object throws a COMException. Every public entry point goes through LogInternal.
 * LogInternal reads the stack frame two levels up to get the caller's file, line and method name,
 * then prefixes the message with the module name and that method. The static constructor also
 * routes debug output to the console.
 */
using BelreVo.Interop.AtlasLogging;
using System;
using System.Diagnostics;

namespace AllDisplaysDialog
{
	class Logger
	{
		public enum Level
		{
			Error,
			Warning,
			Info,
			Debug
		}

		private static IAtlasLogger logger;

		static Logger()
		{
			logger = new AtlasLoggerClass();
			module = "AllDisplays";

			System.Diagnostics.Debug.Listeners.Add(new TextWriterTraceListener(Console.Out));
		}

		private static string module;

		public static void Log(Level level, string message)
		{
			LogInternal(level, message);
		}

		public static void LogException(Exception ex, string message)
		{
			message = message + "\n" + ex.Message + "\n" + ex.StackTrace;
			LogInternal(Level.Error, message);
		}

		public static void Error(string message)
		{
			LogInternal(Level.Error, message);
		}

		public static void Warning(string message)
		{
			LogInternal(Level.Warning, message);
		}

		public static void Info(string message)
		{
			LogInternal(Level.Info, message);
		}

		public static void Info()
		{
			LogInternal(Level.Info, "");
		}

		public static void Debug(string message)
		{

			LogInternal(Level.Debug, message);
		}

		public static void Debug()
		{
			LogInternal(Level.Debug, "");
		}

		private static void LogInternal(Level level, string message)
		{

			// Depth 2 skips LogInternal and the public wrapper, so this is the wrapper's caller;
			// calling LogInternal through a different number of layers would report the wrong
			// method. Without debug symbols the file is null and the line is 0. An empty message
			// leaves the header as just "AllDisplays: Method".
			StackFrame frame = new StackFrame(2, true);
			string file = frame.GetFileName();
			int line = frame.GetFileLineNumber();
			string callingMethodName = frame.GetMethod().Name;

			string header = module + ": " + callingMethodName;

			if (!string.IsNullOrEmpty(message))
			{
				header += " - " + message;
			}

			Log(level, file, line, header);
		}

		private static void Log(Level level, string file, int line, string message)
		{
			if (file == null)
			{
				file = string.Empty;
			}

			if (message == null)
			{
				message = string.Empty;
			}

			try
			{
				logger.LogInfo(level switch { Level.Error => AtlasLoggingLevel.Error, Level.Warning => AtlasLoggingLevel.Warn, Level.Info => AtlasLoggingLevel.Info, _ => AtlasLoggingLevel.Debug }, file, line, message);
			}
			catch (System.Runtime.InteropServices.COMException e)
			{
				System.Diagnostics.Debug.WriteLine("Exception occured while logging the message:\n"
						+ file + " " + line + ": " + message + "\n" + e.ToString());
			}
		}
	}
}
