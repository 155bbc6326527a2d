/*
 * Carries the raw real-time message from a subscription to its Update handlers, such as
 * RtTopic.RtUpdate.
 */
using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public class SubscriptionUpdateEventArgs : EventArgs
    {
        public SubscriptionUpdateEventArgs(IRT_Message message)
        {
            Message = message;
        }

        public IRT_Message Message { get; protected set; }
    }
}
