using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Controls;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// Provides information about a change to the selected benchmark.
    /// </summary>
    public class BenchmarkIdentifiersChangedEventArgs : ValueChangedEventArgs<BenchmarkIdentifierCollection>
    {
        /// <summary>
        /// The source of the change.
        /// </summary>
        readonly BenchmarkIdentifiersChangedSource _Source;

        /// <summary>
        /// Gets the source for the change.
        /// </summary>
        /// <value>
        /// A <see cref="BenchmarkIdentifiersChangedSource"/> identifying the source of the change.
        /// </value>
        public BenchmarkIdentifiersChangedSource Source
        {
            // The source lets handlers tell apart changes they caused themselves, for example to
            // avoid reacting to their own updates.
            get
            {
                return _Source;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="BenchmarkIdentifiersChangedEventArgs"/> class with the specified
        /// old value, new value and source.
        /// </summary>
        /// <param name="oldValue">
        /// A <see cref="BenchmarkIdentifierCollection"/> containing the old collection of benchmark identifiers.
        /// </param>
        /// <param name="newValue">
        /// A <see cref="BenchmarkIdentifierCollection"/> containing the new collection of benchmark identifiers.
        /// </param>
        /// <param name="source">
        /// A <see cref="BenchmarkIdentifiersChangedSource"/> identifying the source of the change.
        /// </param>
        public BenchmarkIdentifiersChangedEventArgs(BenchmarkIdentifierCollection oldValue, BenchmarkIdentifierCollection newValue, BenchmarkIdentifiersChangedSource source)
            : base(oldValue, newValue)
        {
            // The old and new collections are passed to the base class. Because collections are
            // immutable, handlers can compare them by reference to spot an unchanged value.
            _Source = source;
        }
    }
}
