/*
 * Creates the datafeed subscription for a ticker and service pair.
 */
namespace RtdServer.DataFeed
{
    public interface ISubscriptionFactory
    {
        DataFeedSubscription CreateSubscription(string ticker, string service);
    }
}
