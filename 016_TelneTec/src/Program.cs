/*
 * Starts the WPF update-dialog app, but only in the first process of the current session to take a
 * named mutex. While the app runs, a named manual-reset event stays signalled and a TaldeTor COM
 * object is held. On exit, including exit by exception, the mutex is released, the event is reset
 * and the COM object is shut down.
 */
using System;
using System.Threading;
using BelreVo.Interop.TaldeTor;
using BelreVo.Utilities.Atlas;

namespace TelneTec
{
	/// <summary>
	/// This app is in charge of showing the update dialog.
	/// </summary>
	internal static class Program
	{
        #region Lazy Initializers

        private static Mutex _retirementDialogMutex;

        private static Mutex RetirementDialogMutex => _retirementDialogMutex
                                                      ?? (_retirementDialogMutex = new Mutex(false, @"Local\BelreVo-Retirement-Dialog-Shown-Mutex"));

		#endregion
		#region Private Methods

		private static void TryReleaseRetirementDialogMutex()
		{
			try
			{
				RetirementDialogMutex.ReleaseMutex();
			}
			catch (Exception e)
			{
				Log.Error(e);
			}
		}

		/// <summary>
		/// An abandoned mutex, left by a process that ended without releasing it, still grants
		/// ownership, so it counts as locked; any other error counts as not locked.
		/// </summary>
		private static bool TryToLockRetirementDialogMutex(int timeout)
		{
			try
			{
				return RetirementDialogMutex.WaitOne(timeout);
			}
			catch (AbandonedMutexException)
			{
				Log.Warn("Caught AbandonedMutexException; ignoring it");
				return true;
			}
			catch (Exception e)
			{
				Log.Error(e);
				return false;
			}
		}

		#endregion

		#region Public Methods

		/// <summary>This is the main entry point.</summary>
		[STAThread]
		private static void Main()
		{
			// A timeout of 0 tests the mutex without waiting, so a second launch exits at once.
			if (!TryToLockRetirementDialogMutex(0))
			{
                Log.Info("Couldn't lock Retirement Dialog Mutex; another instance is already running.");
				return;
			}

            using (EventWaitHandle readyEvent = new EventWaitHandle(false, EventResetMode.ManualReset, @"Local\BelreVo-Retirement-Dialog-Ready-Event"))
            {
                TaldeTorCoClassClass monClass = new TaldeTorCoClassClass();
                // Signalled only after the COM object exists; manual reset keeps it signalled for
                // any number of waiters until the finally block resets it.
                readyEvent.Set();

                try
                {
                    App app = new App();
                    app.InitializeComponent();
                    app.Run();
                }
                finally
                {
                    TryReleaseRetirementDialogMutex();
                    readyEvent.Reset();
                    monClass.Shutdown();
                }
            }
		}

		#endregion
	}
}
