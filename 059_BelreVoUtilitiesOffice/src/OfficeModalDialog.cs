using BelreVo.Utilities.Atlas;
using System;
using System.ComponentModel;
using System.Threading;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Class wraps up a WPF dialog instance representing a modal window.
    /// On Office it keeps that window on top.
    /// </summary>
    public class OfficeModalDialog : Window
    {
        private const string WordAppName = "Microsoft Word";
        private OfficeApplication _officeApplication;
        private TimerCallback _timerDelegate;
        private Timer _pollingTimer;
        /// <summary>
        /// officeApplication may be null. Polling then stays off, but FixFocus would log a
        /// NullReferenceException.
        /// </summary>
        public OfficeModalDialog(OfficeApplication officeApplication)
        {
            _officeApplication = officeApplication;
        }

        /// <summary>
        /// Shows the Modal dialog
        /// </summary>
        /// <returns >True if user clicks ok, false if user clicks Cancel</returns>
        public bool? ShowModalDialog()
        {
            // Polling starts before ShowDialog because ShowDialog blocks until the window closes.
            StartPolling();
            var result = ShowDialog();
            // Runs after the dialog closes, so focus goes back to the owner window.
            FixFocus();
            return result;
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            try
            {
                // Stopping here, rather than after ShowDialog returns, ends the timer before the
                // window handle goes away.
                StopPolling();
                base.OnClosing(e);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// On word, the modal dialog does not bring focus back to the 
        /// main Office app window so focus gets messed up.  We're explicity
        /// setting the focus here to fix it.
        /// </summary>
        /// <remarks>Related - PPT-3292</remarks>
        private void FixFocus()
        {
            try
            {
                if (_officeApplication.GetOfficeAppInfo().Name == WordAppName)
                {
                    var windowInteropHelper = new WindowInteropHelper(this);
                    // The owner handle is the Office main window that the dialog was parented to.
                    WinApi.SetFocus(windowInteropHelper.Owner); // Set focus on main window.
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void StartPolling()
        {
            try
            {
                // Polling is used only for single-document hosts; multi-document hosts return
                // here.
                if (_officeApplication == null || _officeApplication.IsMultiDocumentInterface)
                {
                    return;
                }
              
                // The timer thread posts work through MainThread, so that context must exist
                // before the first tick.
                MainThread.InitializeIfNotReady();
                // Clears any earlier timer so repeated calls never leave two timers running.
                StopPolling();
                _timerDelegate = PollingTimerCallback;
                // Fires at once and then every 1000 ms on a thread-pool thread.
                _pollingTimer = new Timer(_timerDelegate, null, 0, 1000);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void StopPolling()
        {
            try
            {
                if (_officeApplication == null || _officeApplication.IsMultiDocumentInterface)
                {
                    return;
                }
                
                if (_pollingTimer != null)
                {
                    // Stops further ticks before disposing. A callback already queued may still
                    // post one final check.
                    _pollingTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
                    _pollingTimer.Dispose();
                    _pollingTimer = null;
                }

                // The delegate is kept in a field while the timer runs and is dropped together
                // with it.
                _timerDelegate = null;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void PollingTimerCallback(object stateInfo)
        {
            try
            {
                // Window handles and WPF objects must be touched on the UI thread, so the check is
                // marshalled there.
                MainThread.Post(o =>
                {
                    CheckAndFixModalDialogPosition();
                }, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void CheckAndFixModalDialogPosition()
        {
            try
            {
                IntPtr foregoundWindow = WinApi.GetForegroundWindow();

                // The modal dialog itself is already in front
                var modalWindowInteropHelper = new WindowInteropHelper(this);
                if (foregoundWindow == modalWindowInteropHelper.Handle)
                {
                    return;
                }

                // Make sure this is a modal window
                if (WinApi.IsWindowEnabled(foregoundWindow))
                {
                    return;
                }

                // The foreground window is disabled; only act if it belongs
                // to the same thread as the modal dialog.
                uint foregroundWindowThreadId, modalThreadId;
                WinApi.GetWindowThreadProcessId(foregoundWindow, out foregroundWindowThreadId);
                WinApi.GetWindowThreadProcessId(modalWindowInteropHelper.Handle, out modalThreadId);
                if (foregroundWindowThreadId != modalThreadId)
                {
                    return;
                }

                OfficeLogger.Info("Bringing modal dialog back to the top");
                // The disabled foreground window shares this dialog's thread, which means it is
                // the owner the dialog has fallen behind.
                WinApi.BringWindowToTop(modalWindowInteropHelper.Handle);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}
