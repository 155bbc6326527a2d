using System;
using System.Threading;
using DMUtilities;
using EvtaTra.Utilities;

namespace EvtaTra.UIControls
{
	/// <summary>
	/// Keeps a modal in front of its Office application while it is shown. Office's SDI gives each
	/// document a top-level window of its own, which the modal does not own: when the user brings
	/// another window of the process to the foreground, the monitor brings the modal back, in the
	/// modal's host context. Windows the modal owns (its own dialogs) are left in front.
	/// </summary>
	public class SdiModalMonitor
	{
		private const int PollMilliseconds = 250;

		private readonly ISdiModal _modal;
		private Timer _timer;

		public SdiModalMonitor(ISdiModal modal)
		{
			_modal = modal ?? throw new ArgumentNullException(nameof(modal));
		}

		public void Start()
		{
			if (_timer == null)
			{
				_timer = new Timer(_ => _modal.RunAsyncInHostContext(KeepModalInFront), null, PollMilliseconds, PollMilliseconds);
			}
		}

		public void Stop()
		{
			_timer?.Dispose();
			_timer = null;
		}

		private void KeepModalInFront()
		{
			if (_timer == null || !_modal.IsDisplayed())
			{
				return;
			}
			IntPtr modal = _modal.HWnd;
			IntPtr foreground = Win.GetForegroundWindow();
			if (modal == IntPtr.Zero || foreground == IntPtr.Zero || foreground == modal || modal.IsParentOf(foreground))
			{
				return;
			}
			if (Win.GetWindowThreadProcessId(foreground) == Win.GetWindowThreadProcessId(modal))
			{
				Logger.LogDebug("Bringing the modal back in front of its application's window", null, 3);
				Win.SetForegroundWindow(modal);
			}
		}
	}
}
