namespace RtdServer.Fql
{
    /// <summary>
    /// The FQL side of the server: it makes the FQL subscriptions of the topics, sends their
    /// requests and refreshes them (FqlHelper, over the 3rd pipe or FENDEMEX).
    /// </summary>
    public interface IFqlHelper : IFqlRequester, IFqlSubscriptionFactory
    {
    }
}
