/*
 * Debounces an event handler. With a positive interval, FireEvent stores the latest sender and
 * args and restarts a WinForms timer, so the handler runs once, with the last arguments, after the
 * interval passes with no new call; the timer's Tick delivers through FlushEvent. A zero or
 * negative interval creates no timer and calls the handler directly.
 */
using System;
using System.Windows.Forms;

namespace BelreVo.Utilities.Atlas
{
    public class BufferedEventFirer
    {
        private readonly Timer _timer;
        private readonly EventHandler _eventToFire;

        private object _sender;
        private EventArgs _e;

        public bool BufferingEnabled
        {
            get => _bufferingEnabled;
            set
            {
                _bufferingEnabled = value;
                // Turning buffering off stops the timer, so a pending call is dropped without
                // firing.
                if (!value && _timer != null)
                {
                    _timer.Stop();
                }
            }
        }

        private bool _bufferingEnabled;

        public BufferedEventFirer(EventHandler eventHandler, int interval)
        {
            try
            {
                _eventToFire = eventHandler;

                if (interval > 0)
                {
                    _timer = new Timer {Interval = interval};
                    _timer.Tick += BufferedEvent;
                    BufferingEnabled = true;
                }
                else
                {
                    BufferingEnabled = false;
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public virtual void FireEvent(object sender, EventArgs e)
        {
            try
            {
                if (BufferingEnabled)
                {
                    _sender = sender;
                    _e = e;
                    // Stop then Start restarts the countdown: with interval 300 and calls at 0,
                    // 100 and 250 ms, the handler fires once near 550 ms with the third call's
                    // arguments.
                    _timer.Stop();
                    _timer.Start();
                }
                else
                {
                    _eventToFire(sender, e);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        public virtual void FlushEvent()
        {
            try
            {
                // Enabled means a call is pending; stopping before firing keeps the Tick from
                // delivering it a second time.
                if (IsTimerEnabled())
                {
                    StopTimer();
                    FireEvent();
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public bool IsTimerEnabled()
        {
            // Works only after construction with a positive interval, since otherwise no timer
            // exists.
            return _timer.Enabled;
        }

        public void StopTimer()
        {
            _timer.Stop();
        }

        private void FireEvent()
        {
            _eventToFire(_sender, _e);
        }

        /// <summary>
        /// Replaces the stored args but keeps the last stored sender, and fires at once without
        /// touching the timer.
        /// </summary>
        protected void FireEvent(EventArgs e)
        {
            _e = e;
            FireEvent();
        }

        private void BufferedEvent(object sender, EventArgs e)
        {
            FlushEvent();
        }
    }
}
