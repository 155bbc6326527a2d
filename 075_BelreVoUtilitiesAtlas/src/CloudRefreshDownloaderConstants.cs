/*
 * Builds a pipe name that ends in the current process's Windows session id, read once when the
 * type initializes; e.g. session 2 gives "Cloud_Refresh_Pipe_2", and if reading fails the error is
 * logged and "1" is used.
 */
using System;
using System.Diagnostics;

namespace BelreVo.Utilities.Atlas
{
	public static class CloudRefreshDownloaderConstants
	{
		private static string _sessionId;

		public static readonly string PipeName = "Cloud_Refresh_Pipe_" + GetSessionId();

		private static string GetSessionId()
		{
			try
			{
				if (_sessionId == null)
				{
					var curProc = Process.GetCurrentProcess();
					_sessionId = curProc.SessionId + "";
					curProc.Dispose();
				}
			}
			catch (Exception e)
			{
				Log.Error("Error requesting Windows Session ID. Defaulting to 1.", e);
				_sessionId = "1";
			}

			return _sessionId;
		}
	}
}
