using System;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// Class to encapsulate "RelativeBenchmarkChanged" event data.
    /// </summary>
    public class RelativeBenchmarkChangedEventArgs : EventArgs
    {
        /// <summary>
        /// The new benchmark ID (a unfolded/folded 'for comparison' name)
        /// </summary>
        public string Benchmark { get; private set; }

        /// <summary>
        /// The new selection state, containing the relative benchmark resolution information
        /// </summary>
        public IdentifiersState IdState { get; private set; }

        /// <summary>
        /// Create relative bechmark changed event args.
        /// </summary>
        /// <param name="newBenchmark">ID of the new benchmark</param>
        /// <param name="state">New selection state containing the new benchmark ID</param>
        public RelativeBenchmarkChangedEventArgs(string newBenchmark, IdentifiersState state)
        {
            // Both values are stored as given; this class only carries data and does no checking.
            this.Benchmark = newBenchmark;
            this.IdState = state;
        }
    }
}
