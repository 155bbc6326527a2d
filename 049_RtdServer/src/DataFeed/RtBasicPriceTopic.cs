/*
 * Decimal price topic that can refuse zero prices and, on the initial message only, records the
 * security type and two currency values read from the message. Subclasses rely on this state: the
 * last-price topic reads SecurityType to choose its field.
 */
using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public class RtBasicPriceTopic : RtDecimalTopic
    {
        private readonly bool _convertZeroToNa;

        protected int _displayUnitDivisor = 1;

        public RtBasicPriceTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory, bool convertZeroToNa)
            :base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _convertZeroToNa = convertZeroToNa;
        }

        /// <summary>
        /// When the flag is set, a parsed value of exactly zero throws instead of being returned.
        /// </summary>
        protected override double ProcessField(string data)
        {
            var val = base.ProcessField(data);
            if (_convertZeroToNa && val == 0)
                throw new Exception("Zero price is not allowed for this topic");
            return val;
        }

        public string PriceCurrency { get; private set; }
        public string FeedCurrency { get; private set; }
        public int? SecurityType { get; private set; }
        /// <summary>
        /// SecurityType stays null if its value cannot be parsed as an int.
        /// </summary>
        protected override void StoreSupplimentaryData(IRT_Message msg)
        {
            base.StoreSupplimentaryData(msg);
            if (!msg.initial)
                return;
            int sType;
            SecurityType = Parser.TryParseInt(TryGetValueFromDfMsg(msg, 2024), out sType) ? (int?)sType : null;
            PriceCurrency = TryGetValueFromDfMsg(msg, 2032);
            FeedCurrency = TryGetValueFromDfMsg(msg, 2048);
        }
    }
}
