using System.Runtime.CompilerServices;
using BelreVo.Interop.AtlasLogging;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// This logger will send error messages only to the CLP service. It can be used in cases where we need
	/// an instance of an ILogger but where we do not want anything to be written to a log on disk.
	/// </summary>
	public class ErrorsToClpLogger : Logger
	{
		public ErrorsToClpLogger()
		{
		}

		/// <summary>
		/// Only these two options are taken. The parameterless constructor leaves both false, which
		/// turns repeat suppression on and stack sending off.
		/// </summary>
		public ErrorsToClpLogger(LoggerOptions options)
		{
			_sendCallStackToClp = options.SendCallStackToClp;
			_logRepeatedErrors = options.LogRepeatedErrors;
		}
		
		/// <summary>
		/// Errors are copied to the usage log unless the ExcludeErrorsFromUsageLog setting is 1.
		/// Other levels are never copied.
		/// </summary>
		public override bool ShouldCopyMessageToUsageLog(AtlasLoggingLevel severity)
		{
			return severity == AtlasLoggingLevel.AtlasLoggingLevel_Error &&
					!ExcludeErrorsFromUsageLog;
		}

		protected override bool SendCallStackToClp
		{
			get { return _sendCallStackToClp; }
		}

		protected override bool LogRepeatedErrors
		{
			get { return _logRepeatedErrors; }
		}

		private readonly bool _sendCallStackToClp;
		private readonly bool _logRepeatedErrors;
	}
}
