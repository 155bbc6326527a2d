using BelreVo.Utilities.Atlas;
using System;
using System.Timers;

namespace ZalleVia
{
    /// <summary>
    /// Timer which can be mocked. It is more important here to have a mock than that the timer
    /// not be recreated. Many use cases do involve intervals of hours though, and recreation avoids
    /// issues with time jitter and the like.
    /// </summary>
    public class ZalleViaTimer : IZalleViaTimer
    {
        /// <summary>
        /// Guards creation and teardown so a restart and a stop from different threads do not leave
        /// two live timers.
        /// </summary>
        private readonly object _timerLock = new object();
        protected Timer _timer;
        protected Action _elapsedHandler;

        /// <inheritdoc/>
        public void Start(double interval, Action elapsedHandler)
        {
            if (elapsedHandler == null)
            {
                throw new ArgumentNullException(nameof(elapsedHandler));
            }

            lock (_timerLock)
            {
                if (_timer != null)
                {
                    // Starting again replaces the previous timer and handler, so only one schedule
                    // is ever active per instance.
                    Stop();
                }

                _elapsedHandler = elapsedHandler;
                _timer = new Timer(interval);

                // We'll restart our timer in TimerElapsed.
                _timer.AutoReset = false;

                _timer.Elapsed += TimerElapsed;
                _timer.Start();
            }
        }

        /// <inheritdoc/>
        public void Stop()
        {
            lock (_timerLock)
            {
                if (_timer != null)
                {
                    _timer.Stop();
                    // Unhooking before disposal stops a disposed timer from calling back into this
                    // instance.
                    _timer.Elapsed -= TimerElapsed;
                    _timer.Dispose();
                    _timer = null;
                }
            }
        }

        private void TimerElapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                // Read outside the lock, so a concurrent Stop can null the timer and leave this
                // run without a restart.
                _elapsedHandler();
                _timer?.Start();
            }
            catch (Exception ex)
            {
                // A throwing handler is logged and the timer is not restarted, so the repeat stops
                // until Start is called again.
                Log.Error(ex);
            }
        }
    }
}
