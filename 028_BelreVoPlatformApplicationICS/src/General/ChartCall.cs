using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Describes a call that is made on an FF_Chart object.
    /// </summary>
    public class ChartCall
    {
        [NotNull]
        private readonly string _callName;

        private readonly bool _syncPoint;

        /// <summary>
        /// The name of the call that was made.
        /// </summary>
        [NotNull]
        public string Name { get { return _callName; } }

        /// <summary>
        /// Gets whether the call requires a point at which all events queued up before the event must have completed before calls
        /// continue to be made.
        /// </summary>
        public bool SyncPoint { get { return _syncPoint; } }

        /// <summary>
        /// Constructs a ChartCall object from a method name and whether it is a synchronization point.
        /// </summary>
        /// <param name="name">The name of the method that was called on the native chart object.</param>
        /// <param name="syncPoint">Whether or not this call requires all subsequent non-sync-point calls to wait
        /// before proceeding.</param>
        public ChartCall([NotNull] string name, bool syncPoint)
        {
            // The name is stored without a null check; the NotNull annotation is the only contract
            // on it.
            this._callName = name;
            this._syncPoint = syncPoint;
        }
    }
}
