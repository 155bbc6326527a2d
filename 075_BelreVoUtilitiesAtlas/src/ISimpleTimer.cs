using System;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides a simple timer interface with Start and Stop functionality.
    /// </summary>
    public interface ISimpleTimer
    {
        /// <summary>
        /// Starts the timer with the specified interval and callback action.
        /// </summary>
        /// <param name="interval">The timer interval in milliseconds.</param>
        /// <param name="callback">The action to execute when the timer elapses.</param>
        void Start(double interval, Action callback);

        /// <summary>
        /// Stops the timer.
        /// </summary>
        void Stop();
    }
}
