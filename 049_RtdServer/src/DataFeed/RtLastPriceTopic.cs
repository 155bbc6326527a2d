/*
 * Last-price topic created with field id -1, which picks its real field only when the initial
 * message arrives. The base call runs first so SecurityType is already stored when
 * GetActualFieldId reads it. Until that happens, ProcessField refuses every value. Zero prices are
 * allowed, because false is passed to the base.
 */
using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public class RtLastPriceTopic : RtBasicPriceTopic
    {
        private bool _fieldIdUpdated;
        private readonly bool _postMarket;

        public RtLastPriceTopic(long topicid, string ticker, string service, ISubscriptionFactory subscriptionFactory, bool postMarket) 
            : base(topicid, ticker, service, -1, subscriptionFactory, false)
        {
            _postMarket = postMarket;
        }

        protected override void StoreSupplimentaryData(IRT_Message msg)
        {
            base.StoreSupplimentaryData(msg);
            if (!msg.initial)
                return;

            // The field id is chosen again on every initial message, so a changed security type
            // moves the topic to the matching field.
            _fieldId = GetActualFieldId();
            _fieldIdUpdated = true;
        }

        protected override double ProcessField(string data)
        {
            if (!_fieldIdUpdated) // should not happen really
                throw new Exception("Cannot update last price because the actual field ID was not set");

            return base.ProcessField(data);
        }

        /// <summary>
        /// A post-market request always uses 300. Otherwise type 5 maps to 320 and any other type
        /// maps to 610. A missing type throws an unrecoverable error.
        /// </summary>
        private int GetActualFieldId()
        {
            if (_postMarket) // requesting post session price
                return 300;

            if (SecurityType == null)
                throw new DataUnrecoverableException("Security type is missing from datafeed, so fdslive would not be able to determine the last-price");

            // TT updated the field used to get curr/Bond with accrued interest from: (5, 320) to 610
            // Keeping the old field for security type 5
            switch (SecurityType.Value)
            {
                case 5:
                    return 320;
                default:
                    return 610;
            }
        }
    }
}
