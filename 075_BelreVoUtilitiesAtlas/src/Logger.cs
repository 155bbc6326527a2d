using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using BelreVo.Interop.AtlasLogging;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// Logging utility that creates message in the following format:
	///
	/// "[Assembly].[Type] Full.Method.Name:" Provided Message  Exception: Exception.Message
	/// </summary>
	public class Logger
	{
		private bool _abortLogging;
		private int _failCount;
		private const int MaxFails = 3;
		private readonly object FailLock = new object();
		private static bool? _excludeErrorsFromUsageLog;
		private static bool? _logFullExceptionDetail;

		protected virtual bool LogRepeatedErrors
		{
			get { return true; }
		}

		protected virtual bool LogInnerExceptions
		{
			get { return false; }
		}

		protected virtual bool LogFullExceptionDetail
		{
			get
			{
				// The value is read once and then cached for the process. If the read fails, false
				// is returned without caching, so the next call tries again.
				if (_logFullExceptionDetail == null)
				{
					try
					{
						_logFullExceptionDetail = RegistryHelper.GetRegistryBoolSetting(@"Logging",
							@"LogFullExceptionDetail", false);
					}
					catch
					{
						return false;
					}
				}
				return (bool) _logFullExceptionDetail;
			}
		}

		protected virtual bool SendCallStackToClp
		{
			get { return false; }
		}

		protected virtual string SourceFilename
		{
			get { return Constants.DefaultSourceFileName; }
		}

		protected virtual string ErrorEventName
		{
			get { return Constants.DefaultErrorEventName; }
		}

		protected virtual string FailsafeLog
		{
			get { return Constants.DefaultFailsafeLog; }
		}

		protected virtual string TimingEventName
		{
			get { return Constants.DefaultTimingEventName; }
		}

		protected virtual string ExceptionDelimiter
		{
			get { return Constants.DefaultExceptionDelimeter; }
		}

		public static bool ExcludeErrorsFromUsageLog
		{
			get
			{
				// Only a stored value of exactly 1 excludes errors. A read failure is cached as
				// false.
				if (_excludeErrorsFromUsageLog == null)
				{
					try
					{
						_excludeErrorsFromUsageLog =
							RegistryHelper.GetRegistryIntSetting(@"Logging", @"ExcludeErrorsFromUsageLog") == 1;
					}
					catch
					{
						_excludeErrorsFromUsageLog = false;
					}
				}
				return (bool) _excludeErrorsFromUsageLog;
			}
		}

		public virtual void WriteToVisualStudio(string msg)
		{
		}

		public class LogEventArgs : EventArgs
		{
			public string Message { get; private set; }

			public LogEventArgs(string message)
			{
				Message = message;
			}
		}

		public event EventHandler<LogEventArgs> ErrorLogged;

		private void OnErrorLogged(string message)
		{
			EventHandler<LogEventArgs> handler = ErrorLogged;
			if (handler != null)
			{
				// The sender is null, so handlers must not rely on it to identify the logger.
				handler(null, new LogEventArgs(message));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void WriteToAtlasLog(string message, AtlasLoggingLevel level, int lineNumber, string sourceFile)
		{
			try
			{
				IAtlasLogger logger =
					CoCreateInstanceInProc.Create<IAtlasLogger>(CLSID_AtlasLogger);
				try
				{
					if (string.IsNullOrEmpty(sourceFile))
						sourceFile = SourceFilename;
					logger.LogInfo(level, sourceFile, lineNumber, message);
				}
				finally
				{
					try
					{
						// Releases the COM object right away rather than waiting for finalization.
						// A failed release is ignored so it cannot trigger the failsafe path.
						System.Runtime.InteropServices.Marshal.ReleaseComObject(logger);
					}
					catch
					{
					}
				}
			}
			catch (Exception ex)
			{
				FailSafeLogger("***** Logging error : " + ex.Message);
				lock (FailLock)
				{
					// Logging to the COM service stops on the fifth failure: the count is compared
					// before it is incremented, so failures 1 to 4 leave it running. After that,
					// every message goes only to the failsafe file.
					_abortLogging = _failCount++ > MaxFails;
				}
			}
		}

		/// <summary>
		/// Static method for logging exceptions from everywhere.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Write(AtlasLoggingLevel atlasLevel, string message, Exception exception = null, int callDepthOffset = 0,
			string callerFile = null, int lineNo = 0, string callerMemberName = null)
		{
			// Caller line and file attributes describe the direct caller. When an offset points
			// further up the stack they would not match, so line and file are left for the
			// exception or the stack to supply.
			bool isLineFromCaller = lineNo > 0 && callDepthOffset == 0;

			int lineNumber = isLineFromCaller ? lineNo : 0;
			string fileName = isLineFromCaller
				? // Our best bet for an appropriate filename is to use the caller's file path. To support the 
					// CallerFilePath attribute, do not accept a filename that came from elsewhere.
					Path.GetFileName(callerFile)
				: // Use the buried source filename (if present), obtain from the exception or call stack.
					string.Empty;

			WriteBase(atlasLevel, message, exception, lineNumber, fileName, new StackTrace(), callDepthOffset);
		}

		/// <summary>
		/// Static method for logging exceptions from everywhere.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Write(AtlasLoggingLevel atlasLevel, string message, int lineNumber, string filename)
		{
			WriteBase(atlasLevel, message, null, lineNumber, filename, new StackTrace());
		}

		private bool ShouldSkipMethod(MethodBase methodBase)
		{
			try
			{
				object[] attributes = methodBase.GetCustomAttributes(true);
				foreach (object attribute in attributes)
				{
					if (attribute is SkipInLogStackAttribute)
						return true;
				}
				return false;
			}
			catch
			{
				// Do not omit the caller.
				return false;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void WriteBase(AtlasLoggingLevel atlasLevel, string message, Exception exception, int lineNumber, string filename, StackTrace callStack, int callDepthOffset = 0)
		{
			// Frame 0 is WriteBase and frame 1 is the public Write, so frame 2 is the code that
			// asked to log. NoInlining on these methods keeps those frames in place, and
			// callDepthOffset moves the pick further out for wrapper helpers.
			int currentLevel = 2 + callDepthOffset;
			string formattedMessage = string.Empty;
			try
			{
				MessageInfo info = new MessageInfo {LineNumber = lineNumber, Filename = filename};

				// Clamps a large offset to the outermost frame so GetFrame gets a valid index.
				if (currentLevel > callStack.FrameCount - 1 && callStack.FrameCount > 0)
					currentLevel = callStack.FrameCount - 1;

				MethodBase methodBase = callStack.GetFrame(currentLevel).GetMethod();
				// Walks outward past any method marked with SkipInLogStackAttribute so the entry
				// names the first unmarked caller.
				while (ShouldSkipMethod(methodBase) && currentLevel < callStack.FrameCount)
				{
					currentLevel++;
					methodBase = callStack.GetFrame(currentLevel).GetMethod();
				}

				ParseMessageInfo(info, methodBase, exception);

				formattedMessage = FormatMessage(info, exception, message);

				bool hasJustReachedThreshhold;
				// When repeat suppression is on, the sixth identical error in a row is sent once,
				// prefixed with RepeatMessage. Later identical ones are dropped, even from the
				// usage log, until a different error arrives.
				if (HaveRepeatedEnough(atlasLevel, formattedMessage, out hasJustReachedThreshhold))
				{
					if (hasJustReachedThreshhold)
					{
						message = string.IsNullOrEmpty(message) ? RepeatMessage : RepeatMessage + ". " + message;
						formattedMessage = FormatMessage(info, exception, message);
					}
					else
					{
						// Ditch this message and don't even bother sending it to the usage log, since now we're officially repeating ourselves
						return;
					}
				}

				WriteToVisualStudio(formattedMessage);

				// Once _abortLogging is set, ErrorLogged is no longer raised and the usage log is
				// not written either.
				if (!_abortLogging)
				{
					WriteToAtlasLog(formattedMessage, atlasLevel, info.LineNumber, info.Filename);
					if (atlasLevel == AtlasLoggingLevel.AtlasLoggingLevel_Error)
						OnErrorLogged(formattedMessage);
				}

				if (_abortLogging)
					FailSafeLogger(formattedMessage);

				else if (ShouldCopyMessageToUsageLog(atlasLevel))
					SendErrorToUsageLog(info, message, exception);
			}
			catch (Exception ex)
			{
				// if we fail while logging, at least try to log a little about the failure...
				string msg = string.Format("*** Logging error: {0} (attempting to log the following: {1})",
					ex.Message, formattedMessage);
				try
				{
					FailSafeLogger(msg);
				}
				catch (Exception)
				{
					WriteToVisualStudio(msg);
				}
			}
		}

		private string _previousMessage = string.Empty;
		private int _repeatCount;
		private const int RepeatThreshhold = 5;
		private const string RepeatMessage = "Repeated error";

		protected virtual bool HaveRepeatedEnough(AtlasLoggingLevel atlasLevel, string message, out bool hasJustReachedThreshhold)
		{
			hasJustReachedThreshhold = false;

			// The default is true, which means nothing is ever suppressed. Only subclasses that
			// return false get the repeat handling below.
			if (LogRepeatedErrors)
				return false;

			if (atlasLevel != AtlasLoggingLevel.AtlasLoggingLevel_Error)
				return false;

			// Only consecutive repeats count. Any different error resets the counter and becomes
			// the new comparison text.
			if (!string.Equals(message, _previousMessage, StringComparison.Ordinal))
			{
				_repeatCount = 0;
				_previousMessage = message;
				return false;
			}

			_repeatCount++;
			if (_repeatCount == RepeatThreshhold)
			{
				hasJustReachedThreshhold = true;
				return true;
			}

			return _repeatCount > RepeatThreshhold;
		}

		/// <summary>
		/// Determines where Logger should also copy the information to the Usage log.
		/// </summary>
		/// <param name="severity">Indicates how severe the error is.</param>
		/// <returns>Flag indicating whether the message should be placed in the Usage Log.</returns>
		public virtual bool ShouldCopyMessageToUsageLog(AtlasLoggingLevel severity)
		{
			try
			{
				return false;
			}
			catch
			{
				return false;
			}
		}
		public class MessageInfo
		{
			public string AssemblyName;
			public string TypeName;
			public string MethodName;
			public string Filename;
			public int LineNumber;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void ParseMessageInfo(MessageInfo info, MethodBase methodBase, Exception exception)
		{
			info.MethodName = methodBase.Name;
			info.TypeName = methodBase.DeclaringType.Name;
			string assemblyName = methodBase.DeclaringType.AssemblyQualifiedName;
			if (!string.IsNullOrEmpty(assemblyName))
				info.AssemblyName = assemblyName.Split(new[] {','})[1].Trim();

			// Use exception to parse filename and line number if not given. 
			if (exception != null && info.LineNumber == 0)
			{
				ParseException(exception, out info.LineNumber, out info.Filename);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual string FormatMessage(MessageInfo info, Exception exception, string message)
		{
			// Example output: "MyAsm.MyType.Run: Failed.  Exception: Bad input".
			return string.Join(".", info.AssemblyName, info.TypeName, info.MethodName) + ": " + Combine(message, exception);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static void ParseException(Exception exception, out int lineNumber, out string fileName)
		{
			lineNumber = 0;
			fileName = "";

			// Passing true requests file and line info. Without a pdb these come back as 0 and
			// null, which leave the defaults set above.
			StackTrace trace = new StackTrace(exception, true);

			if (trace.FrameCount == 0)
				return;

			// The last frame captures the source info
			StackFrame frame = trace.GetFrame(trace.FrameCount - 1);

			if (frame == null)
				return;

			lineNumber = frame.GetFileLineNumber();
			string pathFileName = frame.GetFileName();
			if (string.IsNullOrEmpty(pathFileName))
				return;

			fileName = new FileInfo(pathFileName).Name;
		}

		private void ShowFrames(StackTrace trace)
		{
			ShowFrames(trace, false);
		}

		private void ShowFrames(StackTrace trace, bool showFileInfo)
		{
			string pad = "";
			for (int i = 0; i < trace.FrameCount; i++)
			{
				StackFrame frame = trace.GetFrame(i);
				MethodBase method = frame.GetMethod();

				WriteToVisualStudio(string.Format(pad + "{1} Method: {2}.{0}", method.Name, i, method.DeclaringType));
				if (showFileInfo)
				{
					// note:  if the file isn't there, the GetFileName() fails silently
					WriteToVisualStudio(string.Format(pad + "{1}  File: {0}", frame.GetFileName(), i));
					WriteToVisualStudio(string.Format(pad + "{1}  Line Number: {0}", frame.GetFileLineNumber(), i));
				}

				pad += "  ";
			}
		}

		/// <summary>
		/// Formats a message with exception information
		/// </summary>
		/// <param name="message">Custom message to be prepended to error information.</param>
		/// <param name="ex">Exception information to be logged.</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		protected string Combine(string message, Exception ex)
		{
			if (ex == null)
			{
				return message;
			}

			StringBuilder exceptionMessage = new StringBuilder(message);
			
			// Do not spend time producing the string for the exception detail if we won't be using it.
			string exceptionString = LogFullExceptionDetail
				? ex.ToString()
				: LogInnerExceptions ? GetAllExceptionMessages(ex, "\n   InnerException: ") : ex.Message;

			if (exceptionMessage.Length > 0)
			{
				// Adds a period only when one is missing, so "Failed" and "Failed." both become
				// "Failed.  Exception: ...". An empty message gets neither the period nor the
				// delimiter.
				if (!(exceptionMessage.ToString().EndsWith(".")))
				{
					exceptionMessage.Append(".");
				}
				exceptionMessage.Append(ExceptionDelimiter);
			}
			exceptionMessage.Append(exceptionString);

			return exceptionMessage.ToString();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private static string GetAllExceptionMessages(Exception ex, string delimeter)
		{
			StringBuilder s = new StringBuilder(ex.Message);
			if (ex.InnerException != null)
			{
				// Recursion follows the InnerException chain outward to inward, e.g. "Outer\n
				// InnerException: Inner".
				s.Append(delimeter).Append(GetAllExceptionMessages(ex.InnerException, delimeter));
			}
			return s.ToString();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void FailSafeLogger(string message)
		{
			try
			{
				WriteToVisualStudio("FailSafeLogger: " + message);

				// Select path where executing assembly is located.
				string path = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), FailsafeLog);
				FileInfo file = new FileInfo(path);
				using (StreamWriter w = new StreamWriter(file.Open(FileMode.Append, FileAccess.Write, FileShare.ReadWrite)))
				{
					w.AutoFlush = true;
					w.WriteLine("FailSafeLogger: " + message);
				}
			}
			catch (Exception failEx)
			{
				WriteToVisualStudio("FailSafeLogger: Failed writing file. " + failEx.Message);
			}
		}
		// Using a nested class allows us to temporarily use the nice looking constant names while also avoiding
		// an issue with our constants being exposed to users of the class. Without this approach the constants
		// will interfere with attempts to reference certain types (such as Constants.TimingEventName). 
		private static class Constants
		{
			public const string DefaultFailsafeLog = "failsafe.log";
			public const string DefaultSourceFileName = "unknown";
			public const string DefaultTimingEventName = "AtlasTiming";
			public const string DefaultErrorEventName = "AtlasError";
			public const string DefaultExceptionDelimeter = "  Exception: ";
		}
		[AttributeUsage(AttributeTargets.Method)]
		public class SkipInLogStackAttribute : Attribute
		{
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		private Dictionary<string, string> GenerateSystemParameters()
		{
			try
			{
				return new Dictionary<string, string>
				{
					// e.g. 6.2.9200.0
					{"OSVersion", Environment.OSVersion.ToString()},
					{"OSBitness", Environment.Is64BitOperatingSystem ? "x64" : "x86"},
					{"NETVersion", Environment.Version.ToString()},
					{"Language", CultureInfo.CurrentCulture.EnglishName}
				};
			}
			catch (Exception)
			{
				// We should be logging exceptions from this class, but logging it here could cause infinite recursion.
				return new Dictionary<string, string>();
			}
		}

		/// <summary>
		/// Combine two dictionaries, with existing entries in map A taking prescedence over map B
		/// </summary>
		/// <returns>A union B</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static Dictionary<string, string> MergeDictionaries(Dictionary<string, string> a, Dictionary<string, string> b)
		{
			// Keys in a win. An entry in b is added only when its key is absent, so
			// caller-supplied props override generated ones.
			var result = new Dictionary<string, string>(a);
			foreach (var kvp in b)
			{
				if (result.ContainsKey(kvp.Key)) continue;
				result[kvp.Key] = kvp.Value;
			}

			return result;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual Dictionary<string, string> GenerateUsageParameters(string applicationName,
			string applicationVersion, Dictionary<string, string> props = null)
		{
			// A props dictionary supplied by the caller is not modified. The merges return new
			// dictionaries.
			Dictionary<string, string> parameters = props ?? new Dictionary<string, string>();
			try
			{
				Dictionary<string, string> usageParams = new Dictionary<string, string>
				{
					{"APP", applicationName},
					{"AppVersion", applicationVersion},
					{"AppBitness", Environment.Is64BitProcess ? "x64" : "x86"}
				};

				// Validate that we don't overwrite any existing data
				parameters = MergeDictionaries(parameters, usageParams);
				// System parameters are merged last and therefore lose to both the caller props
				// and the application fields.
				parameters = MergeDictionaries(parameters, GenerateSystemParameters());

				return parameters;
			}
			catch (Exception)
			{
				// We should be logging exceptions from this class, but logging it here could cause infinite recursion.
				return parameters;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual Dictionary<string, string> GenerateLogTimingParameters(string eventName,
			float elapsedTimeInSeconds, string applicationName, string applicationVersion,
			Dictionary<string, string> props = null)
		{
			try
			{
				Dictionary<string, string> parameters = GenerateUsageParameters(applicationName, applicationVersion, props);

				var timingParams = new Dictionary<string, string>
				{
					{"Metric", eventName},
					{"Data", string.Format(CultureInfo.InvariantCulture, "{0:0.0###}", elapsedTimeInSeconds)},
				};

				// For NaN, Data is still written ("NaN"), but TimeElapsed is left out.
				if (!double.IsNaN(elapsedTimeInSeconds))
				{
					// In the future we'll be able to automatically deduce this type, but until then we have to specify it with a prefix "@JSON:"
					string formattedTimeString = "@JSON:" + elapsedTimeInSeconds.ToString("R", CultureInfo.InvariantCulture);

					timingParams.Add("TimeElapsed", formattedTimeString);
				}

				parameters = MergeDictionaries(parameters, timingParams);

				return parameters;
			}
			catch (Exception)
			{
				// We should be logging exceptions from this class, but logging it here could cause infinite recursion.
				return props ?? new Dictionary<string, string>();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void LogTiming(string eventName, float elapsedTimeInSeconds, string applicationName,
			string applicationVersion, Dictionary<string, string> props = null, string usageEventName = null)
		{
			try
			{
				Dictionary<string, string> parameters = GenerateLogTimingParameters(eventName, elapsedTimeInSeconds,
					applicationName, applicationVersion, props);

				// An empty or null usageEventName falls back to TimingEventName.
				LogUsage(string.IsNullOrEmpty(usageEventName) ? TimingEventName : usageEventName, parameters);
			}
			catch (Exception)
			{
				// We should be logging exceptions from this class, but logging it here could cause infinite recursion.
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void SendErrorToUsageLog(MessageInfo info, string customMessage, Exception exception)
		{
			string msg = customMessage;
			if (exception != null)
			{
				if (!string.IsNullOrEmpty(customMessage))
					msg += ": ";
				msg += LogInnerExceptions ? GetAllExceptionMessages(exception, " | InnerException: ") : exception.Message;
			}
			Dictionary<string, string> usageDict = new Dictionary<string, string> {{"ErrMsg", msg}};
			usageDict["Project"] = info.AssemblyName;
			usageDict["Module"] = info.TypeName;
			usageDict["Routine"] = info.MethodName;
			// Line and file are sent only when at least one of them is known.
			if (info.LineNumber != 0 || !string.IsNullOrEmpty(info.Filename))
			{
				usageDict["line"] = info.LineNumber.ToString();
				usageDict["file"] = info.Filename;
			}
			if (exception != null && SendCallStackToClp)
				usageDict.Add("CallStack", exception.ToString());

			LogUsage(ErrorEventName, usageDict);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void LogUsage(string eventName, Dictionary<string, string> eventProps)
		{
			try
			{
				// Build two-dimensional string array of usageParameters
				string[,] usageParams = new string[eventProps.Count, 2];
				int i = 0;

				foreach (KeyValuePair<string, string> property in eventProps)
				{
					usageParams[i, 0] = property.Key;
					usageParams[i, 1] = property.Value;
					i++;
				}

				IAtlasLogger atlasLogger =
					CoCreateInstanceInProc.Create<IAtlasLogger>(CLSID_AtlasLogger);

				Array usageArray = usageParams;
				atlasLogger.LogUsage(eventName, ref usageArray);
			}
			catch (Exception ex)
			{
				FailSafeLogger("***** Logging error : " + ex.Message);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void LogUsageWithApplicationInformation(string eventName, string applicationName,
			string applicationVersion, Dictionary<string, string> eventProps)
		{
			LogUsage(eventName, GenerateUsageParameters(applicationName, applicationVersion, eventProps));
		}

		private static readonly Guid CLSID_AtlasLogger = typeof(AtlasLoggerClass).GUID;
	}
}
