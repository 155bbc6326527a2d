using System;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// Class to encapsulate "RelativeIdentifierChanged" event data.
    /// </summary>
    public class RelativeIdentifierChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RelativeIdentifierChangedEventArgs"/> class.
        /// </summary>
        /// <param name="id">
        /// The identifier.
        /// </param>
        public RelativeIdentifierChangedEventArgs(string id)
        {
            // Holds the value as it was assigned to RelativeID, which may be null or empty.
            this.ID = id;
        }

        /// <summary>
        /// Gets the relative benchmark ID that has changed
        /// </summary>
        public string ID { get; private set; }
    }
}
