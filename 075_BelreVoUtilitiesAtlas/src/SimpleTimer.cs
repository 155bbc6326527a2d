/*
 * Runs a callback over and over on a System.Timers.Timer, restarting the one-shot timer only after
 * the callback returns, so each interval counts from the end of one run to the start of the next.
 * Start replaces any existing timer and callback, and Stop disposes the timer.
 */
using System;
using Timer = System.Timers.Timer;

namespace BelreVo.Utilities.Atlas
{
    public class SimpleTimer : ISimpleTimer
    {
        private readonly object _timerLock = new object();

        private Timer _timer;
        private Action _callback;

        public void Start(double interval, Action callback)
        {
            if (callback == null) throw new ArgumentNullException(nameof(callback));
            lock (_timerLock)
            {
                if (_timer != null)
                {
                    // Stop takes the same lock again, which does not deadlock because Monitor
                    // locks are re-entrant on the owning thread.
                    Stop();
                }
                _callback = callback;

                _timer = new Timer(interval);
                // With AutoReset off, Elapsed fires once per Start, and TimerElapsed starts the
                // timer again.
                _timer.AutoReset = false;
                _timer.Elapsed += TimerElapsed;
                _timer.Start();
            }
        }

        public void Stop()
        {
            lock (_timerLock)
            {
                if (_timer != null)
                {
                    _timer.Stop();
                    _timer.Elapsed -= TimerElapsed;
                    _timer.Dispose();
                    _timer = null;
                }
            }
        }

        /// <summary>
        /// A callback that throws is logged here. Because the restart comes after the callback, the
        /// exception also ends the cycle.
        /// </summary>
        private void TimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                _callback();
                // Stop sets _timer to null, so a Stop during the callback ends the cycle instead
                // of restarting it.
                _timer?.Start();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
    }
}
