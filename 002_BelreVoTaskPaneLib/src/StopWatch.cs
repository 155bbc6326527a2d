using System.Diagnostics;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The sidebar's <see cref="IStopWatch"/>: a <see cref="Stopwatch"/>.
    /// </summary>
    public class StopWatch : Stopwatch, IStopWatch
    {
        public new static StopWatch StartNew()
        {
            var stopWatch = new StopWatch();
            stopWatch.Start();
            return stopWatch;
        }
    }
}
