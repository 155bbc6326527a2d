/*
 * Turns a time-of-day field into a value computed by a supplied delegate. Without a date field,
 * the time is added to DateTimeOffset.MinValue with zero offset. With a date field, the cached
 * date and GMT offset taken from earlier messages are combined with the time. For example, date D,
 * offset +01:00 and time 09:30 give D 09:30 +01:00.
 */
using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public class RtTimeTopic : RtAdvancedFieldTopic<object>
    {
        public delegate object CalculateValue(DateTimeOffset time);

        private readonly CachedField<TimeSpan> _gmtOffset;
        private readonly CachedField<DateTime> _date;
        private readonly CalculateValue _calculator;

        public RtTimeTopic(long topicid, string ticker, string service, int fieldId, FIDS? dateField,
            ISubscriptionFactory subscriptionFactory, CalculateValue calculator)
            :base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _calculator = calculator;
            if (dateField != null)
                _date = new CachedField<DateTime>((FIDS)dateField, Parser.TryParseDate);
            // The offset cache is always created, but it is only fed and read when a date field
            // exists.
            _gmtOffset = new CachedField<TimeSpan>((FIDS)2037, RtTimeHelper.TryParseGmtOffset);
        }

        protected override void StoreSupplimentaryData(IRT_Message msg)
        {
            base.StoreSupplimentaryData(msg);
            // With no date field, neither cache is needed, so the messages are skipped.
            if (_date == null)
                return;

            _gmtOffset.ProcessMessage(msg);
            _date.ProcessMessage(msg);
        }

        protected override bool ProcessField(string data, out object result)
        {
            var timeOfDay = Parser.ParseTime(data);

            // A time of exactly midnight parses to zero ticks, so it is reported as no data rather
            // than as a value.
            if (timeOfDay.Ticks == 0)
            {
                result = null;
                return false;
            }

            if (_date == null)
            {
                result = _calculator(DateTimeOffset.MinValue + timeOfDay);
                return true;
            }

            // Until messages have supplied both the date and the offset, no value can be produced.
            if (!_date.Value.HasData || !_gmtOffset.Value.HasData)
            {
                result = null;
                return false;
            }

            var dateTime = new DateTimeOffset(_date.Value.TypedData, _gmtOffset.Value.TypedData) + timeOfDay;
            result = _calculator(dateTime);
            return true;
        }
    }
}
