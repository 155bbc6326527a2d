/*
 * Exchange-rate topic whose ticker is the two currency arguments joined with "-FX1" (e.g. "USD"
 * and "EUR" give "USDEUR-FX1"), read from field 300 of service "FDS1".
 */
using System;

namespace RtdServer.DataFeed
{
    public class RtExchangeRateTopic : RtDecimalTopic
    {
        public RtExchangeRateTopic(long topicid, string primaryCurrency, string currencyParam, ISubscriptionFactory subscriptionFactory)
            : base(topicid, primaryCurrency + currencyParam + "-FX1", "FDS1", 300, subscriptionFactory)
        {
        }

        protected override double ProcessField(string data)
        {
            var value = base.ProcessField(data);
            // Zero passes; only values below zero are rejected.
            if (value < 0)
                throw new Exception("Received negative exchange rate");

            return value;
        }
    }
}
