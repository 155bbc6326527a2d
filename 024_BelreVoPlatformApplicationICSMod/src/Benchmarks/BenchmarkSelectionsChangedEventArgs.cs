using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// Class to encapsulate "BenchmarkIdentifiersModified" event data.
    /// </summary>
    public class BenchmarkSelectionsChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="BenchmarkSelectionsChangedEventArgs"/> class.
        /// </summary>
        /// <param name="selectionsAdded"> The selections added. </param>
        /// <param name="selectionsRemoved">The selections removed.</param>
        public BenchmarkSelectionsChangedEventArgs(IEnumerable<string> selectionsAdded, IEnumerable<string> selectionsRemoved)
        {
            // The sequences are stored as given, with no copy.
            this.BenchmarksAdded = selectionsAdded;
            this.BenchmarksRemoved = selectionsRemoved;
        }

        /// <summary>
        /// Gets the benchmarks added in this event.
        /// </summary>
        public IEnumerable<string> BenchmarksAdded { get; private set; }

        /// <summary>
        /// Gets the benchmarks removed in this event.
        /// </summary>
        public IEnumerable<string> BenchmarksRemoved { get; private set; }
    }
}
