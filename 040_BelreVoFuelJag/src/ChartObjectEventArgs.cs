using System;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// Structure to raise the chart event handling
    /// from the chart to our shell
    /// </summary>
    public class ChartObjectEventArgs : EventArgs
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="newEventName">Name of the event</param>
        public ChartObjectEventArgs(string newEventName)
        {
            // Only the event name crosses over from the ActiveX event. It is set once here and is
            // read-only afterwards.
            EventName = newEventName;
        }

        /// <summary>
        /// Name of the element causing this event
        /// </summary>
        public string EventName { get; }
    }
}
