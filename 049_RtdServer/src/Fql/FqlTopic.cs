using BelreVo.Utilities.Atlas;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;

namespace RtdServer.Fql
{
    /// <summary>
    /// This abstract class implements the functionality that we want all FQL based topics to inherit from.
    /// </summary>
    public abstract class FqlTopic<T> : AbstractTopic<T>, IFqlObserver
    {
        /// <summary>
        /// A copy of the query that was used to generate the FqlUpdate.
        /// </summary>
        public string Query { get; private set; }

        // The provider of the FQL subscriptions
        private readonly IFqlSubscriptionFactory _fqlHelper;

        // The subscription object that we'll use to generate update requests.
        private IFqlSubscription _fqlSubscription;

        protected FqlTopic(long topicid, string ticker, string fqlQuery, IFqlSubscriptionFactory fqlHelper)
            : base(topicid)
        {
            Ticker = ticker;
            Query = fqlQuery;
            _fqlHelper = fqlHelper;
        }

        /// <summary>
        /// The handler is attached before Refresh so the first response cannot arrive with no
        /// listener.
        /// </summary>
        protected override void SubscribeImpl()
        {
            // Register a new subscription, and start pulling updates.
            _fqlSubscription = _fqlHelper.MakeSubscription(Ticker, Query);
            _fqlSubscription.Update += FqlUpdate;
            _fqlSubscription.Refresh();
        }

        /// <summary>
        /// Detaching first stops a late response from updating this topic after it has
        /// unsubscribed.
        /// </summary>
        protected override void UnsubscribeImpl()
        {
            // First disconnect from our events, then kill the subscription.
            _fqlSubscription.Update -= FqlUpdate;
            _fqlSubscription.Dispose();
        }

        /// <summary>
        /// Converts the raw FQL result into the value type of the topic.
        /// </summary>
        protected abstract T UpdateFqlData(object data);

        #region FQl Callback methods

        /// <summary>
        /// Every outcome sets TypedValue, so subscribers always see either a value or an error type
        /// and never a stale result.
        /// </summary>
        public void FqlUpdate(object sender, FqlUpdateEventArgs args)
        {
            try
            {
                if (args.Response.IsNa)
                {
                    // FqlResponse type TopicValue error and pass it along to all subscribers
                    Log.Warn("FQL response is NA for " + Ticker + "^" + Query);
                    // NA is reported as its own error type so callers can tell missing data from a
                    // failure.
                    TypedValue = new TopicValue<T>(TopicErrorType.FqlNa);
                }
                else
                {
                    TypedValue = new TopicValue<T>(UpdateFqlData(args.Response.Result));
                }
            }
            catch (Exception e)
            {
                Log.Warn("Error updating Fql value for ticker " + Ticker + " and query " + Query, e);
                // Conversion or decoding failures are reported as a generic error rather than
                // propagated to the sender.
                TypedValue = new TopicValue<T>(TopicErrorType.Generic);
            }
        }
        #endregion
    }

    public class FqlSimpleTopic : FqlTopic<Object>
    {
        public FqlSimpleTopic(long topicid, string ticker, string fqlQuery, IFqlSubscriptionFactory fqlHelper)
            : base(topicid, ticker, fqlQuery, fqlHelper)
        {
        }

        protected override object UpdateFqlData(object data)
        {
            // The raw FQL value is passed through unchanged.
            return data; 
        }
    }

    public class FqlTemplatedTopic<T> : FqlTopic<T>
    {
        public FqlTemplatedTopic(long topicid, string ticker, string fqlQuery, IFqlSubscriptionFactory fqlHelper)
            : base(topicid, ticker, fqlQuery, fqlHelper)
        { }

        protected override T UpdateFqlData(Object data)
        {
            // Invariant culture keeps string-to-number conversion independent of the user's
            // regional settings; an incompatible value throws and becomes a Generic error in
            // FqlUpdate.
            return (T)Convert.ChangeType(data, typeof(T), CultureInfo.InvariantCulture);
        }
    }
}
