/*
 * A live FQL query for a ticker. It can be refreshed or canceled through its token, and it raises
 * Update once a response arrives.
 */
using System;
using System.Threading;

namespace RtdServer.Fql
{
    public interface IFqlSubscription : IDisposable
    {
        string Ticker { get; }
        string Query { get; }
        CancellationToken CancelToken { get; }

        void Refresh();

        event EventHandler<FqlUpdateEventArgs> Update;

        void OnResponseReceived(IFqlResponse response);
    }
}
