using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Concurrent;

namespace RtdServer.Fql
{
    /// <summary>
    /// This class keeps track of the objects that need FQL updates. Subscribing and unsubscribing from an 
    /// FQL subscription update the set of FQL requests to send.  The Core RtdServer class will periodically
    /// call to refresh the set of FQL requests down to the lowest level concrete FQL class.
    /// </summary>
    public abstract class FqlHelper : IFqlHelper
    {
        /// <summary>
        /// Keys act as a set of live subscriptions; the byte value is never read, so a concurrent
        /// dictionary gives thread-safe add and remove without a separate lock.
        /// </summary>
        private readonly ConcurrentDictionary<IFqlSubscription, byte> _refreshList =
            new ConcurrentDictionary<IFqlSubscription, byte>();
        private const byte DummyValue = 0; // The concurrent dictionary doesn't have a set, so this is a hack.
        private DateTimeOffset _refreshTimeStamp = DateTimeOffset.UtcNow;

        public abstract void MakeAsyncFqlRequest(IFqlSubscription request);

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Do nothing.
        }

        public void AddToRefreshList(IFqlSubscription subscription)
        {
            // TryAdd ignores a subscription that is already present, so adding twice does not
            // double its refreshes.
            _refreshList.TryAdd(subscription, DummyValue);

            // When the underlying client object unsubscribes, it should not receive any more FQL updates in order to
            // not build up stale FQL responses in memory. Hence, remove it from the list.
            subscription.CancelToken.Register(() =>
                                                  {
                                                      byte unusedVariable;
                                                      // The removed value is discarded; only the key
                                                      // matters.
                                                      _refreshList.TryRemove(subscription, out unusedVariable);
                                                  });
        }

        /// <summary>
        /// Called by the Core RtdServer class to update all registered clients in the FQL Refresh List
        /// </summary>
        public void RefreshFqlTopicsIfRequired()
        {
            var now = DateTimeOffset.UtcNow;
            // Callers may invoke this as often as they like; work happens at most once per
            // FqlFetchInterval.
            if (!IsItTimeToRefreshFql(now)) return;

            Log.Info("Performing FQL update because " + Constants.FqlFetchInterval + " has elapsed");
            // The timestamp is set before refreshing, so a slow or throwing Refresh does not cause
            // an immediate retry on the next call.
            _refreshTimeStamp = now;
            // Enumerating a ConcurrentDictionary tolerates concurrent adds and removes, so a
            // cancellation mid-loop does not throw here.
            foreach (var pair in _refreshList)
            {
                pair.Key.Refresh();
            }
        }

        #region IFqlSubscriptionFactory Overrides
        public IFqlSubscription MakeSubscription(string ticker, string query)
        {
            return new FqlSubscription(ticker, query, this);
        }
        #endregion

        #region Private Methods
        private bool IsItTimeToRefreshFql(DateTimeOffset utcNow)
        {
            // Strictly greater: a call exactly one interval after the last refresh does not
            // refresh yet.
            return (utcNow - _refreshTimeStamp) > Constants.FqlFetchInterval;
        }
        #endregion
    }
}
