/*
 * Keeps one feed's subscriptions in two maps, request to tag and tag to request, so each feed
 * message can be handed to OnMessage along with the FdfRequest it belongs to. Request asks a
 * short-lived limit wrapper whether the new request gets a full subscription, then subscribes
 * under _subscriptionsLock. Cancel drops both map entries and the feed tag, then tells the limit
 * wrapper. The constructor registers ConvertSubscriptions with the limit wrapper, which later
 * calls it to resubscribe live requests in the other mode.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    /// <summary>
    /// Subscriptions of the real-time fetcher on the feed, keyed by <see cref="FdfRequest"/>. A
    /// subscription streams every tick (full subscription) while the process holds no more than the
    /// full-subscription limit, and binned updates beyond it; crossing the limit either way
    /// resubscribes the live subscriptions in the other mode.
    /// </summary>
    internal sealed class BelrevoDataFeedApiWrapper : IFullSubscriptionLimitController, IDisposable
    {
        private readonly IFdfWrapper _fdf;
        private readonly object _subscriptionsLock = new object();
        /// <summary>
        /// This reverses _subscriptions, mapping feed tag to request, so OnFdfMessage can find the
        /// request for an incoming tag.
        /// </summary>
        private readonly Dictionary<int, FdfRequest> _requestsByTag = new Dictionary<int, FdfRequest>();
        private readonly Dictionary<FdfRequest, Subscription> _subscriptions = new Dictionary<FdfRequest, Subscription>();
        private readonly TickObserver _tickObserver = new TickObserver();
        private bool _isDisposed;

        private class Subscription
        {
            /// <summary>
            /// Tag is the positive id the feed returned, and IsFullSubscription records the mode so
            /// ConvertSubscriptions can pick the subscriptions to switch.
            /// </summary>
            public int Tag;
            public bool IsFullSubscription;
        }

        public event OnRequestMessageEventHandler OnMessage;

        /// <summary>
        /// Feed messages are hooked first, then this instance and its conversion callback are
        /// registered with a limit wrapper created just for this call, which also gets the default
        /// mode.
        /// </summary>
        public BelrevoDataFeedApiWrapper(IFdfWrapper fdf, bool upgradeToFsByDefault)
        {
            Contract.Requires(fdf != null);

            _fdf = fdf;
            _fdf.OnMessage += OnFdfMessage;
            using (var limits = new FullSubscriptionLimitWrapper())
            {
                limits.AddFdfWrapperInstance(this, ConvertSubscriptions);
                limits.UpdateFSByDefault = upgradeToFsByDefault;
            }
        }

        public bool Request(FdfRequest request, out bool isPending)
        {
            Contract.Requires(request != null);

            // The limit decision is made before taking the lock, and Subscribe then uses it.
            bool isFullSubscription;
            using (var limits = new FullSubscriptionLimitWrapper())
            {
                isFullSubscription = limits.AddFDFRequestFullSub(request);
            }

            lock (_subscriptionsLock)
            {
                return Subscribe(request, isFullSubscription, out isPending);
            }
        }

        public void Cancel(FdfRequest request)
        {
            Contract.Requires(request != null);

            lock (_subscriptionsLock)
            {
                Subscription subscription;
                // An unknown request is ignored, and then the limit wrapper is not told about it
                // either.
                if (!_subscriptions.TryGetValue(request, out subscription))
                {
                    return;
                }
                _subscriptions.Remove(request);
                _requestsByTag.Remove(subscription.Tag);
                _fdf.Cancel(subscription.Tag);
            }

            // The limit wrapper is updated after the lock is released, with a count of one.
            using (var limits = new FullSubscriptionLimitWrapper())
            {
                limits.RemoveFDFRequest(request, 1);
            }
        }

        private bool Subscribe(FdfRequest request, bool isFullSubscription, out bool isPending)
        {
            // The mode reaches the feed as the description text of the bin option.
            var option = (isFullSubscription ? RealTimeBinOption.FullSubscription : RealTimeBinOption.Binned).GetDescription();
            var tag = _fdf.Request(request.Ticker, request.IsSnapshot, option, out isPending);
            // A tag of zero or less means the feed gave no subscription, so nothing is recorded
            // and false is returned.
            if (tag <= 0)
            {
                return false;
            }

            _subscriptions[request] = new Subscription { Tag = tag, IsFullSubscription = isFullSubscription };
            _requestsByTag[tag] = request;
            return true;
        }

        /// <summary>
        /// Resubscribes the live (not snapshot) subscriptions in the mode the limit now allows.
        /// </summary>
        private void ConvertSubscriptions(ConvertBetweenFSAndBucketed direction)
        {
            // BUCKETED_FS converts binned subscriptions to full ones, and any other direction
            // converts to binned.
            var toFullSubscription = direction == ConvertBetweenFSAndBucketed.BUCKETED_FS;
            lock (_subscriptionsLock)
            {
                // Snapshot requests are left alone. ToList copies the matches so the dictionary
                // can change inside the loop.
                var toConvert = _subscriptions.Where(s => !s.Key.IsSnapshot && s.Value.IsFullSubscription != toFullSubscription).ToList();
                foreach (var subscription in toConvert)
                {
                    // The old tag leaves the map before it is cancelled, so a late message
                    // carrying it is ignored. If the new Subscribe fails, the request ends up in
                    // neither map.
                    _requestsByTag.Remove(subscription.Value.Tag);
                    _fdf.Cancel(subscription.Value.Tag);
                    _subscriptions.Remove(subscription.Key);

                    bool isPending;
                    Subscribe(subscription.Key, toFullSubscription, out isPending);
                }
            }
        }

        private void OnFdfMessage(int tag, IRT_Message message)
        {
            FdfRequest request;
            // Only the lookup holds the lock, and the observer and handlers run outside it.
            lock (_subscriptionsLock)
            {
                // Tags that are no longer mapped, such as cancelled or converted ones, are dropped
                // here.
                if (!_requestsByTag.TryGetValue(tag, out request))
                {
                    return;
                }
            }

            _tickObserver.AddMessage(message);
            OnMessage?.Invoke(request, message);
        }

        public Task<IRT_Message> FlushMessages() => _fdf.FlushMessages();

        public bool IsConnected() => _fdf.IsConnected();

        public bool LoadFieldMap() => _fdf.LoadFieldMap();

        public bool WorkstationConnection() => _fdf.WorkstationConnection();

        public bool Disconnect(bool keepRegistration) => _fdf.Disconnect(keepRegistration);

        public void OpenTickObserver() => _tickObserver.TurnOn();

        public void CloseTickObserver() => _tickObserver.TurnOff();

        public void SetDefaultUpdateToFs(bool fs)
        {
            using (var limits = new FullSubscriptionLimitWrapper())
            {
                limits.UpdateFSByDefault = fs;
            }
        }

        public void SetSubscriptionLimit(int limit)
        {
            using (var limits = new FullSubscriptionLimitWrapper())
            {
                limits.FS_Limit = limit;
            }
        }

        /// <summary>
        /// A second call returns at once. Otherwise the instance unregisters from the limit
        /// wrapper, detaches from feed messages and then disposes the feed.
        /// </summary>
        public void Dispose()
        {
            if (_isDisposed)
            {
                return;
            }

            using (var limits = new FullSubscriptionLimitWrapper())
            {
                limits.RemoveFdfWrapperInstance(this);
            }
            _fdf.OnMessage -= OnFdfMessage;
            _fdf.Dispose();
            _isDisposed = true;
        }
    }
}
