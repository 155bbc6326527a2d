using EvtaTra.MessageHandlers;
using EvtaTra.Utilities;
using DMUtilities;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;

namespace EvtaTra.UIControls
{
	/// <summary>
	/// This is a shared SDI <see cref="T:System.Windows.Window"/> base class that creates an <see cref="T:EvtaTra.UIControls.SdiModalMonitor"/> while a modal window is open.
	/// </summary>
	public class SdiOfficeWindow : Window, ISdiModal
	{
		/// <summary>
		/// This enum reflects the various ways a window can be shown through an SDI monitor.
		/// </summary>
		protected enum SupportedModal
		{
			/// <summary>
			/// A modeless window, kept in front of Office's SDI windows while it is shown, with its accelerator key filter.
			/// </summary>
			Modeless = 0,
			/// <summary>
			/// A modal that Microsoft has prescribed as the proper way to perform a real modal dialog on .NET Framework that also works both properly on SDI.
			/// </summary>
			MicrosoftModal = 1,
			/// <summary>
			/// An almost-modal, in which the window is shown as a non-modal window with a disabled owner.
			/// This method is not completely foolproof as some style changes can enable the owner.
			/// </summary>
			NonBlockingModal = 3,
			/// <summary>
			/// A semi-modal window that pushes a new dispatcher frame and blocks all other windows on the same thread
			/// </summary>
			VariableOwnerModal = 2
		}

		private SdiModalMonitor _monitor;

		private nint _hWnd;


		// Do not attempt to show a modal window through any other means other than these methods
		protected void ShowModalDialogWithSdiMonitor(SupportedModal modalType)
		{
			// A window can be in only one modal mode at a time; a second call while the first is
			// active is rejected before any state changes.
			if (_shownWithModalBehavior.HasValue)
			{
				throw new InvalidOperationException("Cannot show as modal dialog if already shown as a modal dialog");
			}
			try
			{
				// The monitor is started before the mode is recorded so that StopSdiMonitor in
				// teardown always has something to stop if a later step throws.
				StartSdiMonitor();
				_shownWithModalBehavior = modalType;
				// Hiding the window is the single exit path for every mode: the visibility handler
				// runs the matching teardown and then clears the mode.
				IsVisibleChanged += ModalDialog_IsVisibleChanged;
				switch (modalType)
				{
					case SupportedModal.Modeless:
						Show();
						AttachAcceleratorKeyFilter();
						break;
					case SupportedModal.MicrosoftModal:
						// ShowDialog and the pushed dispatcher frame block here until the window
						// is hidden, so the switch returns only after teardown has run; the
						// non-blocking mode returns right away.
						ShowWithMicrosoftModalBehavior();
						break;
					case SupportedModal.NonBlockingModal:
						ShowWithNonBlockingModalBehavior();
						break;
					case SupportedModal.VariableOwnerModal:
						ShowWithVariableOwnerModalBehavior();
						break;
					default:
						throw new ArgumentOutOfRangeException(nameof(_shownWithModalBehavior), string.Format("{0} is not supported", _shownWithModalBehavior));
				}
			}
			catch (Exception)
			{
                // Undoes the monitor, mode and visibility handler when showing fails, so the
                // window can be shown modally again later.
                TeardownModalDialogWithSdiMonitor();
                throw;
			}
		}

		private SupportedModal? _shownWithModalBehavior;

		/// <summary>
		/// Gets or sets the non blocking modal acceleratorkey filter.
		/// </summary>
		/// <remarks>
		/// You can specify a list of acceptedkeys to be passed to the control. Anything else will be suppressed.
		/// </remarks>
		/// <value>
		/// The non blocking modal acceleratorkey filter.
		/// </value>
		private AcceleratorKeyFilter _nonBlockingModalAcceleratorKeyFilter;

		/// <summary>
		/// Generic implementation of starting an SdiModalMonitor instance. Override to avoid starting a monitor.
		/// </summary>
		protected virtual void StartSdiMonitor()
		{
			// Any earlier monitor is stopped first, so at most one monitor exists per window;
			// failures are only logged and the dialog still opens without a monitor.
			try
			{
				StopSdiMonitor();
				_monitor = new SdiModalMonitor(this);
				_monitor.Start();
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}
		/// <summary>
		/// Generic implementation of stopping an SdiModalMonitor instance. Override to avoid starting a monitor.
		/// </summary>
		protected virtual void StopSdiMonitor()
		{
			try
			{
				if (_monitor != null)
				{
					_monitor.Stop();
					_monitor = null;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}
		private void TeardownModalDialogWithSdiMonitor()
		{
			if (!_shownWithModalBehavior.HasValue)
			{
				Logger.LogError("Window is not being shown as a modal; failed to unset modality");
				return;
			}
			// The mode is cleared before the monitor is stopped, so a visibility change raised
			// during teardown only logs and does not tear down twice.
			_shownWithModalBehavior = null;
			try
			{
				StopSdiMonitor();
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to stop modal monitor", ex);
			}
			try
			{
				// ReSharper disable once DelegateSubtraction
				IsVisibleChanged -= ModalDialog_IsVisibleChanged;
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to remove visibility changed event", ex);
			}
		}

		private void ModalDialog_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if (!_shownWithModalBehavior.HasValue)
			{
				Logger.LogError("Window is not being shown as a modal");
				return;
			}
			// Only the transition to hidden ends modality; becoming visible again needs no work
			// here.
			if (!(bool)e.NewValue)
			{
				Logger.LogDebug("Breaking out of modality because window became non-visible", null, 3);
				try
				{
					switch (_shownWithModalBehavior)
					{
						case SupportedModal.Modeless:
							RemoveAcceleratorKeyFilter();
							break;
						case SupportedModal.MicrosoftModal:
							TeardownMicrosoftModalBehavior();
							break;
						case SupportedModal.NonBlockingModal:
							TeardownNonBlockingModalBehavior();
							break;
						case SupportedModal.VariableOwnerModal:
							TeardownVariableOwnerModalBehavior();
							break;
						default:
							throw new ArgumentOutOfRangeException(nameof(_shownWithModalBehavior), string.Format("{0} is not supported", _shownWithModalBehavior));
					}
				}
				catch (Exception ex)
				{
					Logger.LogError("Failed to break out of modality when window became non-visible", ex);
				}
				finally
				{
					// Runs even when the mode-specific teardown fails, so the window always leaves
					// the modal state once hidden.
					TeardownModalDialogWithSdiMonitor();
				}
			}
		}

		nint ISdiModal.HWnd
		{
			get
			{
				// The handle is cached on first use; before the window has a native handle this
				// yields zero and the lookup is repeated on the next call.
				if (_hWnd == IntPtr.Zero)
				{
					_hWnd = new WindowInteropHelper(this).Handle;
				}
				return _hWnd;
			}
		}

		/// <summary>
		/// This method will invoke the given action such that any exceptions that occur will be caught and logged without being thrown across the OLE boundary.
		/// <para>This will be called asynchronously.</para>
		/// </summary>
		void ISdiModal.RunAsyncInHostContext(Action action)
		{
			// Note: this uses BeginInvoke to prevent a circular or infinite relationship between these two codebases -- see TFS ID #5980.
			Dispatcher.BeginInvoke(SafeInvoke(action));
		}

		/// <summary>
		/// Wraps an action to catch any exceptions and log them instead of throwing that exception to the caller.
		/// </summary>
		private Action SafeInvoke(Action action)
		{
			// Exceptions are logged and swallowed so that nothing is thrown back through the
			// dispatcher into the host.
			return delegate
			{
				try
				{
					action();
				}
				catch (Exception ex)
				{
					Logger.LogError(ex);
				}
			};
		}

		/// <summary>
		/// Presents only a boolean indication of whether the window has been shown.
		/// </summary>
		bool ISdiModal.IsDisplayed()
		{
			return IsInitialized && IsVisible;
		}
		private void ShowWithMicrosoftModalBehavior()
		{
			try
			{
				// Prescribed by Microsoft to get around WPF's black window of DEATH problem (caused when setting WindowsFormsHosters to modal)
				ShowDialog();
			}
			catch (Exception)
			{
				TeardownMicrosoftModalBehavior();
				throw;
			}
		}

		private void TeardownMicrosoftModalBehavior()
		{
			// This mode needs no extra cleanup because ShowDialog restores its owner itself; only
			// the mode is checked.
			if (_shownWithModalBehavior != SupportedModal.MicrosoftModal)
			{
				Logger.LogError("Window is not being shown as a Microsoft Modal; failed to unset modality");
				return;
			}
		}
		private void AttachAcceleratorKeyFilter()
		{
			// Attaching twice would add the hook twice, so a live filter makes this a no-op.
			if (_nonBlockingModalAcceleratorKeyFilter != null)
			{
				return;
			}
			try
			{
				// The hook can only be added once the window has an HwndSource, which is why this
				// runs after Show.
				_nonBlockingModalAcceleratorKeyFilter = new AcceleratorKeyFilter(NonBlockingModalIgnoredAcceleratorKeys);
				(PresentationSource.FromVisual(this) as HwndSource)?.AddHook(_nonBlockingModalAcceleratorKeyFilter.WndProc);
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}
		private void RemoveAcceleratorKeyFilter()
		{
			if (_nonBlockingModalAcceleratorKeyFilter == null)
			{
				return;
			}
			try
			{
				(PresentationSource.FromVisual(this) as HwndSource)?.RemoveHook(_nonBlockingModalAcceleratorKeyFilter.WndProc);
				// Cleared only after the hook is removed, so a failed removal keeps the reference
				// for another try.
				_nonBlockingModalAcceleratorKeyFilter = null;
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}
		private void ShowWithNonBlockingModalBehavior()
		{
			try
			{
				// The owner is disabled before Show so that no input reaches it while this window
				// appears; without an override nothing is disabled.
				DisableParentWindow();
				Show();
				AttachAcceleratorKeyFilter();
			}
			catch (Exception)
			{
				TeardownNonBlockingModalBehavior();
				throw;
			}
		}
		/// <summary>
		/// This method must be overridden by classes deriving from SdiOfficeWindow.
		/// <para>If implemented, this method allows additional work (such as disabling the window that owns this window) to occur. This could cause this window to be become non-modal (i.e., permit interaction behind the dialog).</para>
		/// <para>To re-enable the window that was made non-modal, override <see cref="M:EnableParentWindow"/></para>
		/// </summary>
		protected virtual void DisableParentWindow()
		{
		}
		/// <summary>
		/// This method *must* be implemented by classes deriving from SdiOfficeWindow.
		/// <para>This method is the "tear down" counterpart to <see cref="M:DisableParentWindow"/> (for example, re-enable a disabled parent window). </para>
		/// </summary>
		protected virtual void EnableParentWindow()
		{
		}

		private void TeardownNonBlockingModalBehavior()
		{
			if (_shownWithModalBehavior != SupportedModal.NonBlockingModal)
			{
				Logger.LogError("Window is not being shown as a non-blocking modal; failed to unset modality");
				return;
			}
			try
			{
				// Each cleanup step has its own try so that a failure in one still lets the others
				// run.
				EnableParentWindow();
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to re-enable the disabled parent window", ex);
			}
			try
			{
				RemoveAcceleratorKeyFilter();
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to remove accelerator key filter", ex);
			}
		}
		private void ShowWithVariableOwnerModalBehavior()
		{
			try
			{
				// Every window on this thread, found before Show, is disabled, so this window
				// stays enabled and all others are blocked.
				DisableThreadWindows();
				Show();
				try
				{
					// PushModal and PopModal stay paired by the finally, even when pushing the
					// frame throws.
					ComponentDispatcher.PushModal();
					if (_modalFrame != null)
					{
						throw new InvalidOperationException("_modalFrame must be null prior to new frame assignment");
					}
					_modalFrame = new DispatcherFrame();
					// Blocks here in a nested message loop until teardown sets Continue to false
					// on this frame.
					Dispatcher.PushFrame(_modalFrame);
				}
				finally
				{
					ComponentDispatcher.PopModal();
				}
			}
			catch (Exception)
			{
				TeardownVariableOwnerModalBehavior();
				throw;
			}
		}

		private void EnableThreadWindows()
		{
			if (_threadWindowIntPtrs == null)
			{
				return;
			}
			foreach (nint hWnd in _threadWindowIntPtrs)
			{
				try
				{
					// Windows destroyed while the dialog was open are skipped by this check.
					if (Win.IsWindow(hWnd))
					{
						Win.EnableWindow(hWnd, true);
					}
				}
				catch (Exception ex)
				{
					Logger.LogError(ex);
				}
			}
			// Cleared so that a second teardown does not enable the windows again.
			_threadWindowIntPtrs = null;
		}
		private void DisableThreadWindows()
		{
			try
			{
				_threadWindowIntPtrs = new EnumThreadWindows(Win.GetCurrentThreadId()).HWnds;
				nint ownHandle = new WindowInteropHelper(this).Handle;
				foreach (nint hWnd in _threadWindowIntPtrs)
				{
					if (hWnd != ownHandle && Win.IsWindow(hWnd))
					{
						Win.EnableWindow(hWnd, false);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}

		private List<nint> _threadWindowIntPtrs;
		private DispatcherFrame _modalFrame;
		private void TeardownVariableOwnerModalBehavior()
		{
			if (_shownWithModalBehavior != SupportedModal.VariableOwnerModal)
			{
				Logger.LogError("Window is not being shown as a variable owner modal; failed to unset modality");
				return;
			}
			if (_modalFrame != null)
			{
				try
				{
					// Ends the nested loop in ShowWithVariableOwnerModalBehavior once control
					// returns to the dispatcher.
					_modalFrame.Continue = false;
					_modalFrame = null;
				}
				catch (Exception ex)
				{
					Logger.LogError("Unable to break out of modal frame", ex);
				}
			}
			try
			{
				EnableThreadWindows();
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to re-enable blocked windows", ex);
			}
			try
			{
				// Activates the owner after the other windows are enabled again, since a disabled
				// window cannot take the foreground.
				nint ownerHandle = this.GetOwnerHandle();
				if (ownerHandle != IntPtr.Zero && Win.IsWindow(ownerHandle))
				{
					Win.SetForegroundWindow(ownerHandle);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError("Unable to set Window OwnerHandle to the foreground", ex);
			}
		}
		/// <summary>
		/// These chars represent the list of keys that will be suppressed from being forwared to this Window while it's in "nonblocking modal" mode.
		/// </summary>
		protected virtual IEnumerable<char> NonBlockingModalIgnoredAcceleratorKeys { get; } = new List<char>();
	}
}
