/*
 * Times a scope: the stopwatch starts at construction, and Stop or Dispose halts it, then calls
 * the subclass's CaptureMeasurement.
 */
using System;
using System.Diagnostics;

namespace BelreVo.Utilities.Atlas
{
    public abstract class ScopedTimer : IDisposable
    {
        protected ScopedTimer()
        {
            Timer = Stopwatch.StartNew();
        }

        public void Dispose()
        {
            Stop();
        }

        public void Stop()
        {
            Timer.Stop();
            CaptureMeasurement();
        }



        protected Stopwatch Timer { get; set; }

        /// <summary>
        /// Runs only after Timer has stopped, so the elapsed time read here is final.
        /// </summary>
        protected abstract void CaptureMeasurement();
    }
}
