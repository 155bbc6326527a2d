using System;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Holds only the delegate type used to hand actions from the real-time fetcher to the caller's
    /// queue.
    /// </summary>
    public class Fetcher_Delegates
    {
        /// <summary>
        /// A delegate for queuing actions recieved from the RT fetcher.
        /// </summary>
        /// <param name="action">The action.</param>
        public delegate void QueueActionDelegate(Action action);
    }
}
