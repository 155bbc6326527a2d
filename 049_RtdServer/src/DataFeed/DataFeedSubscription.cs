/*
 * Represents one ticker and service request and relays its non-stale messages as Update events
 * until disposed. Subscribe and Dispose delegate to the helper that created it, and a shared lock
 * ensures no Update is raised once Dispose has begun.
 */
using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public class DataFeedSubscription : IDisposable
    {
        private readonly IDataFeedHelper _dataFeedHelper;
        private readonly string _service;
        private readonly string _ticker;
        private readonly object _subscriptionLock = new object();

        public string Service
        {
            get { return _service; }
        }

        public string Ticker
        {
            get { return _ticker; }
        }

        private bool _isDisconnected;

        public DataFeedSubscription(string ticker, string service, IDataFeedHelper dataFeedHelper)
        {
            _dataFeedHelper = dataFeedHelper;
            _service = service;
            _ticker = ticker;
        }

        /// <summary>
        /// Monitor locks are reentrant, so Dispose can run from an Update handler that is already
        /// inside ProcessMessage's lock on the same thread without blocking.
        /// </summary>
        public void Dispose()
        {
            lock (_subscriptionLock)
            {
                _isDisconnected = true;
                _dataFeedHelper.Unsubscribe(this);
            }
        }

        public void Subscribe()
        {
            _dataFeedHelper.Subscribe(this);
        }

        public event EventHandler<SubscriptionUpdateEventArgs> Update;

        public void ProcessMessage(IRT_Message msg)
        {
            // Stale messages are dropped before taking the lock.
            if (msg.stale)
                return;

            lock (_subscriptionLock)
            {
                if (_isDisconnected)
                    return;

                OnUpdate(new SubscriptionUpdateEventArgs(msg));
            }
        }

        protected virtual void OnUpdate(SubscriptionUpdateEventArgs args)
        {
            EventHelper.Raise(Update, this, args);
        }
    }
}
