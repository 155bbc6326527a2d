using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    /// <summary>
    /// Class to encapsulate "TickersChanged" event data.
    /// </summary>
    public class TickersChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TickersChangedEventArgs"/> class.
        /// </summary>
        /// <param name="idState">State of the identifier.</param>
        /// <param name="removalType">Type of the removal.</param>
        /// <param name="tickersAdded">The tickers added.</param>
        /// <param name="tickersRemoved">The tickers removed.</param>
        public TickersChangedEventArgs(IdentifiersState idState, TickersChangedRemovalType removalType, IList<string> tickersAdded, IList<string> tickersRemoved)
        {
            // The added and removed lists come from set differences, so each holds distinct
            // tickers.
            this.IdState = idState;
            this.RemovalType = removalType;
            this.TickersAdded = tickersAdded;
            this.TickersRemoved = tickersRemoved;
        }

        /// <summary>
        /// Gets the IdState.
        /// </summary>
        /// <value>
        /// The Selections.
        /// </value>
        public IdentifiersState IdState { get; private set; }

        /// <summary>
        /// Gets the list of tickers that was added in this event.
        /// </summary>
        /// <value>
        /// The tickers added.
        /// </value>
        public IList<string> TickersAdded { get; private set; }

        /// <summary>
        /// Gets the list of tickers that was removed in this event.
        /// </summary>
        /// <value>
        /// The tickers remove.
        /// </value>
        public IList<string> TickersRemoved { get; private set; }

        /// <summary>
        /// Gets the type of the removal for the purpose of putting the right value of the Reason in the IDWidget Resource Usage Report.
        /// They are primarily used in Increment and Decrement Quantities.
        /// </summary>
        public TickersChangedRemovalType RemovalType { get; private set; }
    }
}
