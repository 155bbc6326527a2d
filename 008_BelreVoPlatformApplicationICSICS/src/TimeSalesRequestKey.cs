/*
 * Identifies one server query and can be serialized with Json.NET. Equality and hashing use
 * ticker, interval, start and end but not the time zone. Requests differing only in zone therefore
 * share one key, and the zone of whichever key was stored first is the one used.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Diagnostics.Contracts;

    using Newtonsoft.Json;

    /// <summary>
    /// Only tagged properties are serialized; the frequency is written under the name "Interval".
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesRequestKey : IEquatable<TimeSalesRequestKey>
    {
        [JsonProperty("Ticker")]
        public string Ticker { get; private set; }

        [JsonProperty("TimeZone")]
        public TimeZoneWrapper TimeZone { get; private set; }

        [JsonProperty("Interval")]
        public IntradayFrequency Interval { get; private set; }

        [JsonProperty("StartTime")]
        public TimeSalesDateTime StartTime { get; private set; }

        [JsonProperty("EndTime")]
        public TimeSalesDateTime EndTime { get; private set; }

        /// <summary>
        /// Used by Json.NET, which fills the private setters through their JsonProperty tags.
        /// </summary>
        [JsonConstructor]
        private TimeSalesRequestKey()
        {
        }

        public TimeSalesRequestKey(string ticker, TimeZoneWrapper timezone, IntradayFrequency freq, TimeSalesDateTime st, TimeSalesDateTime et)
        {
            Contract.Requires(!string.IsNullOrEmpty(ticker));
            Contract.Requires(timezone != null);
            Contract.Requires(st != null);
            Contract.Requires(et != null);

            this.Ticker = ticker;
            this.TimeZone = timezone;
            this.Interval = freq;
            this.StartTime = st;
            this.EndTime = et;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            if (!(obj is TimeSalesRequestKey))
            {
                return false;
            }

            // The type was already checked, so the cast cannot give null.
            return this.Equals(obj as TimeSalesRequestKey);
        }

        // this is used to get the unique line from server
        // ticker, frequency, start time and end time determines a single line from server
        public bool Equals(TimeSalesRequestKey requestKey)
        {
            if (requestKey == null)
            {
                return false;
            }

            if (ReferenceEquals(this, requestKey))
            {
                return true;
            }

            // For example, two keys with the same ticker, interval and window, one at +1h and one
            // at the unknown zone, are equal.
            return this.Ticker == requestKey.Ticker &&
                this.Interval.Equals(requestKey.Interval) &&
                this.StartTime.Equals(requestKey.StartTime) &&
                this.EndTime.Equals(requestKey.EndTime);
        }

        public override int GetHashCode()
        {
                // Must hash exactly the members Equals compares, or equal keys could hash apart
                // and dictionary lookups would miss.
                return this.Ticker.GetHashCode() ^
                    this.Interval.GetHashCode() ^
                    this.StartTime.GetHashCode() ^
                    this.EndTime.GetHashCode();
        }
    }
}
