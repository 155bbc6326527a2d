/*
 * Hides a visible WPF window for the lifetime of this object and brings it back after disposal.
 * OnDispose queues work on the current dispatcher at idle priority, and that work starts a 500 ms
 * Windows Forms timer. The first tick stops and disposes the timer and reopens the window with
 * ShowDialog.
 */
using System;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;
using EvtaTra;
using EvtaTra.Utilities;
using Timer = System.Windows.Forms.Timer;

namespace DMUtilities
{
    public class WindowHideRestorer : DisposableBase
    {
        private readonly Window _window;
        private Timer _timer;

        public WindowHideRestorer(Window theWindow)
        {
            // A null or non-visible window leaves _window null, which makes disposal do nothing.
            if (theWindow == null ||
                theWindow.Visibility != Visibility.Visible)
            {
                return;
            }

            _window = theWindow;
            _window.Hide();
        }

        private void InitializeTimer()
        {
            try
            {
                _timer = new Timer
                {
                    Interval = 500
                };
                _timer.Tick += TimerEventProcessor;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        protected override void OnDispose()
        {
            try
            {
                if (_window == null)
                {
                    return;
                }

                Action action = delegate
                {
                    try
                    {
                        InitializeTimer();

                        _timer.Start();
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex);
                    }
                };

                // ApplicationIdle defers the restore until the dispatcher has finished
                // higher-priority work.
                Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, action);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void TimerEventProcessor(object myObject, EventArgs myEventArgs)
        {
            try
            {
                _timer.Stop();
                _timer.Dispose();

                // ShowDialog shows the window modally and does not return until it closes, so the
                // tick handler stays inside this call until then.
                _window.ShowDialog();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }
    }
}
