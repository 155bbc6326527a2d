using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
	internal static class Integrity
	{
		private const int NumberOfFailuresToDisable = 3;

		/// <summary>
		/// Counts are kept per user id, including "UNKNOWN", so switching users resets the
		/// effective count; the dictionary is not locked.
		/// </summary>
		private static Dictionary<string, int> _failureCountsByUser = new Dictionary<string, int>();

		/// <summary>
		/// Calls to disable the provider must complete fairly quickly for this to work.
		/// Repeated failures may result in failure mode, which then this will detect and 
		/// self-disable rather than nag the user over time.
		/// </summary>
		/// <returns></returns>
		internal static bool IsInFailureMode()
		{
			int failureCount;
			// Disabled once a user reaches 3 recorded failures; it stays disabled until Clear.
			return _failureCountsByUser.TryGetValue(CredentialManager.CurrentUserId, out failureCount)
				&& (failureCount >= NumberOfFailuresToDisable);
		}

		internal static void Fail()
		{
			int failureCount;
			var user = CredentialManager.CurrentUserId;
			_failureCountsByUser.TryGetValue(user, out failureCount);
			_failureCountsByUser[user] = ++failureCount;
			Log.Warn(string.Format("AtlasSettings operation failure.  Failure count = {0}", failureCount));
			// Logs the disabling only on the third failure, not on every failure after it.
			if (failureCount == NumberOfFailuresToDisable)
			{
				Log.Error("Disabling server due to repeated failures.");
			}
		}

		internal static void Clear()
		{
			_failureCountsByUser = new Dictionary<string, int>();
		}
	}
}
