/*
 * Issues asynchronous FQL requests and refreshes the subscriptions registered for refresh.
 */
using System;

namespace RtdServer.Fql
{
    public interface IFqlRequester : IDisposable
    {
        void MakeAsyncFqlRequest(IFqlSubscription request);
        void AddToRefreshList(IFqlSubscription subscription);
        void RefreshFqlTopicsIfRequired();
    }
}
