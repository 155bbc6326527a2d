/*
 * Subscription lifecycle and connection contract shared by the direct helper and its
 * background-thread wrapper; subscriptions are created through ISubscriptionFactory.
 */
using System;
using BelreVo.Interop.DataService;

namespace RtdServer.DataFeed
{
    public interface IDataFeedHelper : IDisposable, ISubscriptionFactory
    {
        void Subscribe(DataFeedSubscription subscription);
        void Unsubscribe(DataFeedSubscription subscription);
        void Connect();
        event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;
    }
}
