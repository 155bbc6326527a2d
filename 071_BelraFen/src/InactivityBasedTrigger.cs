/*
 * Runs an action once a set number of milliseconds pass with no further StartWaiting call, with
 * each call restarting the countdown. The timer fires once per countdown, on a timer thread.
 * Action runs are serialized by a lock, and any errors are logged.
 */
using System;
using System.Timers;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
	class InactivityBasedTrigger
	{
		private readonly Action _action;
		private readonly string _operationName;
		private readonly Timer _timer;
		private readonly object _actionLock = new object();
		private readonly object _timerStateLock = new object();

		public InactivityBasedTrigger(int timeToWait, Action action, string operationName = null)
		{
			if (timeToWait <= 0)
			{
				throw new ArgumentOutOfRangeException("timeToWait", timeToWait, "timeToWait must be greater than zero");
			}

			_action = action;
			_operationName = operationName;
			_timer = new Timer(timeToWait);
			// Fires once; after that, nothing runs until StartWaiting is called again.
			_timer.AutoReset = false;
			_timer.Elapsed += OnWaitTimeElapsed;
		}

		private void OnWaitTimeElapsed(object sender, EventArgs e)
		{
			PerformAction();
		}

		public virtual void StartWaiting()
		{
			try
			{
				lock (_timerStateLock)
				{
					// Stop then Start restarts the countdown. With a 500 ms wait, calls at 0 and
					// 300 ms fire the action at 800 ms.
					_timer.Stop();
					_timer.Start();
				}
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}

		public virtual void PerformAction()
		{
			try
			{
				StopWaiting();
				Trigger();
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}

		public void StopWaiting()
		{
			lock (_timerStateLock)
			{
				_timer.Stop();
			}
		}

		private void Trigger()
		{
			try
			{
				// Prevents two overlapping elapsed events from running the action at the same
				// time.
				lock (_actionLock)
				{
					_action.Invoke();
				}
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}
	}
}
