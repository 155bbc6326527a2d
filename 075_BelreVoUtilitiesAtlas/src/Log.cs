/*
 * Static logging facade that forwards every call to one shared Logger instance. That instance
 * starts as a plain Logger and can be replaced through SetGlobalLogger or
 * OverrideGlobalLoggerSoErrorsGoToClp, after which every call goes to the new logger. The level
 * methods Debug, Info, Warn and Error each come in three shapes: message only, exception only, and
 * both. The compiler fills in the caller's file, line and member through caller-info attributes.
 * The class also forwards usage and timing events and encrypts strings with a fixed key.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using BelreVo.Interop.AtlasLogging;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// Contains logging facilities that are compatible with BelreVo.Interop.AtlasLogging
	/// </summary>
	public static class Log
	{
		/// <summary>
		/// Key passed to AesEncryptionHelper by both EncryptString and DecryptString; a round trip
		/// works only because they share it.
		/// </summary>
		private const string CryptKey = "CHANGE_ME_ENCRYPTION_KEY";

		/// <summary>
		/// Shared target of every method below; not readonly, so it can be swapped at run time.
		/// </summary>
		private static Logger _logger = new Logger();

		/// <summary>
		/// Replaces the target for all later calls. Being internal, it lets only this assembly
		/// install an arbitrary Logger.
		/// </summary>
		internal static void SetGlobalLogger(Logger newLogger)
		{
			_logger = newLogger;
		}

		/// <summary>
		/// Public way to replace the logger, limited to an ErrorsToClpLogger. When no options are
		/// passed, default(LoggerOptions) is used.
		/// </summary>
		public static void OverrideGlobalLoggerSoErrorsGoToClp(LoggerOptions options= default(LoggerOptions))
		{
			var newLogger = new ErrorsToClpLogger(options);
			SetGlobalLogger(newLogger);
		}

		/// <summary>
		/// writes to the Visual Studio Output window. Use as a last resort and for debug messages only. This is not designed for release code.
		/// </summary>
		/// <param name="msg"></param>
		public static void WriteToVisualStudio(string msg)
		{
			// Forwards to the current logger.
			_logger.WriteToVisualStudio(msg);
		}

		/// <summary>
		/// Forwards the event name and its properties unchanged to the current logger.
		/// </summary>
		public static void Usage(string eventName, Dictionary<string, string> eventProps)
		{
			_logger.LogUsage(eventName, eventProps);
		}

		/// <summary>
		/// The result is meant to be fed back to DecryptString, which uses the same key.
		/// </summary>
		public static string EncryptString(string stringToEncrypt)
		{
			return AesEncryptionHelper.Encrypt(CryptKey, stringToEncrypt);
		}

		public static string DecryptString(string encryptedString)
		{
			return AesEncryptionHelper.Decrypt(CryptKey, encryptedString);
		}

		/// <summary>
		/// Prefer using this from outside library.
		/// </summary>
		/// <param name="eventName">name of the event being timed</param>
		/// <param name="elapsedTimeInSeconds">elapsed time for the timed event</param>
		/// <param name="applicationName">name of the app or plugin being timed</param>
		/// <param name="applicationVersion">version of the app being timed</param>
		/// <param name="usageEventName">(OPTIONAL) Usage Event, if any, associated with this event. Use null for no mapping</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void LogTiming(string eventName, float elapsedTimeInSeconds, string applicationName, string applicationVersion, string usageEventName= null)
		{
			// Always passes null as the fifth argument of Logger.LogTiming; the usage event name
			// goes last and may be null.
			_logger.LogTiming(eventName, elapsedTimeInSeconds, applicationName, applicationVersion, null, usageEventName);
		}

		/// <summary>
		/// Logs a message with an explicit source location
		/// </summary>
		/// <param name="level">[in] logging level</param>
		/// <param name="sourceFile">[in] source file where the log message came from</param>
		/// <param name="lineNumber">[in] line number in the sourceCode where the log message came from</param>
		/// <param name="message">[in] message to log</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void LogMessage(AtlasLoggingLevel level, string sourceFile, int lineNumber, string message)
		{
			// The source location comes from the arguments rather than caller-info attributes, and
			// no member name is passed.
			_logger.Write(level, message, lineNumber, sourceFile);
		}
		
		/// <summary>
		/// At each call site the compiler supplies the calling file path, line and member name, and
		/// passing them explicitly overrides that. NoInlining keeps each wrapper as its own stack
		/// frame.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Debug(string message, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelDebug, message,callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Debug(System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			// The message is passed as null, so the exception alone describes the entry.
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelDebug, null,ex,callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Debug(string message, System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			// Carries both the message and the exception.
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelDebug, message, ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
		
		/// <summary>
		/// Same three shapes as Debug, at Info level.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Info(string message, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelInfo, message,callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Info(System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelInfo, null, ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Info(string message, System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelInfo, message, ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		/// <summary>
		/// Same three shapes as Debug, at Warning level.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Warn(string message, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelWarning, message,callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Warn(System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelWarning, null,ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Warn(string message, System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelWarning, message,ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		/// <summary>
		/// Same three shapes as Debug, at Error level; KnowledgeBaseHelper and CustomDialog report
		/// their failures through this overload.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Error(string message, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelError, message,callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Error(System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelError, null,ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Error(string message, System.Exception ex, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
		{
			_logger.Write(AtlasLoggingLevel.AtlasLogLevelError, message,ex, callerFile:callerFile, lineNo: callerLine, callerMemberName:callerMember);
		}
	}
}
