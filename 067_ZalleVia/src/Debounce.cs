/*
 * Collapses a burst of calls into one: each FireEvent restarts a single timer, and only the most
 * recent action runs once the interval passes without a newer call. An internal constructor adds a
 * replacement timer used in place of the real one.
 */
using System;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public class Debounce
    {
        private readonly IZalleViaTimer _timer;
        private readonly int _interval;
        private readonly IZalleViaTimer _fakeTimer;
        /// <summary>
        /// A replacement timer, when given, takes precedence over the one created in the
        /// constructor.
        /// </summary>
        private IZalleViaTimer GetTimer() => _fakeTimer ?? _timer;

        internal Debounce(IZalleViaTimer fakeTimer, int interval) : this(interval)
        {
            _fakeTimer = fakeTimer;
        }

        public Debounce(int interval)
        {
            try
            {
                _interval = interval;
                _timer = new ZalleViaTimer();
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        private readonly object _timerLock = new object();

        /// <summary>
        /// Under _timerLock the timer is stopped and restarted with a new wrapper, which drops any
        /// pending earlier action. The wrapper stops the timer before invoking the action.
        /// Exceptions are logged, not thrown.
        /// </summary>
        public virtual void FireEvent(Action actionToFire)
        {
            try
            {
                lock (_timerLock)
                {
                    Action wrappedAction = () =>
                    {
                        GetTimer().Stop();
                        actionToFire();
                    };

                    GetTimer().Stop();
                    GetTimer().Start(_interval, wrappedAction);
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }
    }
}
