/*
 * Timer contract with start, stop and reset, and elapsed time in milliseconds or ticks.
 */
namespace BelreVo.TaskPane.Lib
{
    public interface IStopWatch
    {
        void Start();

        void Stop();

        void Reset();

        long ElapsedMilliseconds { get; }

        long ElapsedTicks { get; }
    }
}
