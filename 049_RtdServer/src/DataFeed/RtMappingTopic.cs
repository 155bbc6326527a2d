/*
 * Maps a raw field string to an object through a lookup table that is loaded lazily on first use.
 * Keys must be stored in upper case, since the input is upper-cased with invariant culture before
 * the lookup.
 */
using System;
using System.Collections.ObjectModel;

namespace RtdServer.DataFeed
{
    public class RtMappingTopic : RtBasicFieldTopic<object>
    {
        private readonly Lazy<ReadOnlyDictionary<string, object>> _mapping;

        public RtMappingTopic(long topicid, string ticker, string service, int fieldId,
            Lazy<ReadOnlyDictionary<string, object>> mapping, ISubscriptionFactory subscriptionFactory)
            :base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _mapping = mapping;
        }

        protected override object ProcessField(string data)
        {
            // This first access to Value triggers the lazy load. An empty table is treated as a
            // failed load.
            if (_mapping.Value.Count == 0)
                throw new DataUnrecoverableException("Unable to load mapping required for processing updates");

            object value;
            data = data.ToUpperInvariant();
            if (!_mapping.Value.TryGetValue(data, out value))
                throw new Exception("Value " + data + " was not found in mapping");

            return value;
        }
    }
}
