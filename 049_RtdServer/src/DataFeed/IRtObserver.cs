/*
 * Defines a receiver of datafeed subscription updates, keyed by ticker and service.
 */
namespace RtdServer.DataFeed
{
    public interface IRtObserver
    {
        string Ticker { get; }
        string Service { get; }

        void RtUpdate(object sender, SubscriptionUpdateEventArgs args);
    }
}
