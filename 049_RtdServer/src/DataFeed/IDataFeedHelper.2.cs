using System;

namespace RtdServer.DataFeed
{
    /// <summary>
    /// Manages feed connection and subscriptions and reports connection status changes.
    /// </summary>
    public interface IDataFeedHelper : IDisposable, ISubscriptionFactory
    {
        void Subscribe(DataFeedSubscription subscription);
        void Unsubscribe(DataFeedSubscription subscription);

        void Connect();
        event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;
    }
}
