/*
 * Creates the FQL subscription for a ticker and query pair.
 */
namespace RtdServer.Fql
{
    public interface IFqlSubscriptionFactory
    {
        IFqlSubscription MakeSubscription(string ticker, string query);
    }
}
