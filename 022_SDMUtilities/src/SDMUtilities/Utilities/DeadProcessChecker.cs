using System;
using System.Diagnostics;
using System.Threading;
using EvtaTra.Utilities;

namespace SDMUtilities.Utilities
{
	/// <summary>
	/// Samples private memory every 500 ms from construction and stops itself once the footprint
	/// has stayed identical for more than five checks in a row.
	/// </summary>
	public class DeadProcessChecker : IDisposable
	{
		private const int MaxSameFootprintCountAllowed = 5;

		private Timer _checkTimer;
		private long _lastRecordedMemoryFootprint;
		private int _sameMemoryFootprintCount;

		//this is to make sure we can't dispose timer while it's in the process of checking,
		//this might cause a deadlock. the reason doing this instead of lock for the whole Checking method is that
		//we want the timer to keep running while checking.
		private readonly object _timerDisposingMutex = new object();

		public DeadProcessChecker()
		{
			// Due time 0 starts the first check immediately.
			_checkTimer = new Timer(CheckingCallback, null, 0, 500);
		}

		private void CheckingCallback(object state)
		{
			try
			{
				var currentProcess = Process.GetCurrentProcess();
				var currentMemoryFootprint = currentProcess.PrivateMemorySize64;

				if (currentMemoryFootprint == _lastRecordedMemoryFootprint)
				{
					_sameMemoryFootprintCount++;

					// Needs six consecutive unchanged readings, about three seconds, before giving
					// up.
					if (_sameMemoryFootprintCount > MaxSameFootprintCountAllowed)
					{
						Logger.LogWarning("Memory usage hasn't changed for the past five checking cycle during startup." +
										  "This might indicate a hanging SDM process problem.");

						// Stops the timer after the warning, so the warning is logged at most once
						// per instance.
						Dispose();
					}
				}
				else
				{
					_lastRecordedMemoryFootprint = currentMemoryFootprint;
					_sameMemoryFootprintCount = 0;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError("Error happened when trying to checking hanging SDM process", ex);
				// Any failure while sampling also stops checking instead of retrying every tick.
				Dispose();
			}
		}

		public void Dispose()
		{
			try
			{
				lock (_timerDisposingMutex)
				{
					if (_checkTimer != null)
					{
						// Nulling the field under the lock makes repeated Dispose calls, from the
						// callback or from outside, harmless.
						_checkTimer.Dispose();
						_checkTimer = null;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError("Failed to dispose DeadProcessChecker", ex);
			}
		}
	}
}
