/*
 * Payload sent to the time&sales server wrapper: a request key, the off-hour flag and the field
 * list, serialized through opt-in JSON. The remaining properties just read through the key. It
 * does not override Equals, so dictionaries key it by reference.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System.Collections.Generic;

    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesServiceRequest
    {
        /// <summary>
        /// Internal, yet still written to JSON because it carries JsonProperty.
        /// </summary>
        [JsonProperty("RequestKey")]
        internal readonly TimeSalesRequestKey RequestKey;

        [JsonProperty("IsOffHour")]
        public readonly bool IsOffHour;

        [JsonProperty("Fields")]
        public readonly IEnumerable<string> Fields;

        public string Ticker
        {
            get { return RequestKey.Ticker; }
        }

        public TimeZoneWrapper TimeZone
        {
            get { return RequestKey.TimeZone; }
        }

        public IntradayFrequency Interval
        {
            get { return RequestKey.Interval; }
        }

        public TimeSalesDateTime StartTime
        {
            get { return RequestKey.StartTime; }
        }

        public TimeSalesDateTime EndTime
        {
            get { return RequestKey.EndTime; }
        }

        [JsonConstructor]
        private TimeSalesServiceRequest()
        {
        }

        internal TimeSalesServiceRequest(TimeSalesRequestKey request, bool isOffHour, IEnumerable<string> fields)
        {
            this.RequestKey = request;
            this.IsOffHour = isOffHour;
            // The field list is stored as given; the fetcher passes in the key's own HashSet.
            this.Fields = fields;
        }

        public TimeSalesServiceRequest(string ticker, TimeZoneWrapper timzone, IntradayFrequency interval, TimeSalesDateTime st, TimeSalesDateTime et, bool isOffHour, IEnumerable<string> fields)
            : this(new TimeSalesRequestKey(ticker, timzone, interval, st, et), isOffHour, fields)
        {
        }
    }
}
