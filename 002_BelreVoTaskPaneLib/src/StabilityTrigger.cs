/*
 * Polls a TestStable callback on each tick of a Windows Forms timer until it reports stability,
 * then stops the timer, calls ConfirmStable and disposes the state. Both callbacks receive _state
 * by ref, so a test can keep an IDisposable between ticks. The trigger disposes that state once
 * stability is confirmed, on Start while already running, or on Dispose. Stop keeps the state, so
 * a later Start resumes with it.
 */
using System;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;

namespace BelreVo.TaskPane.Lib
{
	public class StabilityTrigger : IDisposable
	{
		public bool Running { get { return _testTimer.Enabled; } }

		public delegate bool TestStable(ref IDisposable lastState);
		private readonly TestStable _testStable;

		public delegate void ConfirmStable(ref IDisposable lastState);
		private readonly ConfirmStable _confirmStable;

		private IDisposable _state;
		private Timer _testTimer;

		public int CheckFrequency
		{
			set
			{
				// An equal value is ignored; a new interval on a running timer restarts its
				// countdown through Stop and Start.
				if (value == _testTimer.Interval)
				{
					return;
				}

				var wasRunning = _testTimer.Enabled;

				if (wasRunning)
				{
					_testTimer.Stop();
				}

				_testTimer.Interval = value;

				if (wasRunning)
				{
					_testTimer.Start();
				}
			}
		}

		public StabilityTrigger(TestStable testStable, ConfirmStable confirmStable, int checkFrequency)
		{
			_testStable = testStable;
			_confirmStable = confirmStable;

			_testTimer = new Timer { Interval = checkFrequency };
			_testTimer.Tick += RunTestForStability;
		}

		~StabilityTrigger()
		{
			Dispose();
		}

		public void Start()
		{
			if (_testTimer.Enabled)
			{
				if (_state != null)
				{
					_state.Dispose();
					_state = null;
				}

				_testTimer.Stop();
			}

			_testTimer.Start();
		}

		public void Stop()
		{
			if (_testTimer.Enabled)
			{
				_testTimer.Stop();
			}
		}

		public void RunTestForStability(object o, EventArgs e)
		{
			try
			{
				if (_testTimer == null || _testStable == null)
				{
					return;
				}

				if (!_testStable(ref _state))
				{
					return;
				}

				_testTimer.Stop();

				// Stopping the timer first means no further test runs after stability is found. If
				// ConfirmStable throws, the catch logs it and _state is left undisposed.
				_confirmStable(ref _state);

				if (_state != null)
				{
					_state.Dispose();
					_state = null;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		public void Dispose()
		{
			if (_testTimer != null)
			{
				if (_testTimer.Enabled)
				{
					_testTimer.Stop();
				}

				_testTimer = null;
			}

			if (_state != null)
			{
				_state.Dispose();
				_state = null;
			}
		}
	}
}
