/*
 * Describes one caller request: ticker, time zone, interval, window and a single field. Equality
 * covers all six, so TimeSalesGroup treats equal requests as one. Unlike TimeSalesRequestKey, both
 * zone and field count toward equality.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Diagnostics.Contracts;

    public class TimeSalesRequest : IEquatable<TimeSalesRequest>
    {
        public readonly string Ticker;

        public readonly TimeZoneWrapper TimeZone;

        public readonly TimeSalesDateTime StartTime;

        public readonly TimeSalesDateTime EndTime;

        public readonly IntradayFrequency Frequency;

        public readonly string Field;

        /// <summary>
        /// Field has no contract check, yet Equals and GetHashCode call methods on it, so it is
        /// expected to be non-null.
        /// </summary>
        public TimeSalesRequest(string ticker, TimeZoneWrapper timezone, IntradayFrequency freq, string field, TimeSalesDateTime st, TimeSalesDateTime et)
        {
            Contract.Requires(!string.IsNullOrEmpty(ticker));
            Contract.Requires(timezone != null);
            Contract.Requires(st != null);
            Contract.Requires(et != null);
            // The visible(front - end) object is : Ticker, TimeZone, Frequency(Interval),
            // 0930 - 1030(each day)StartTime, EndTime and Field which make up of the main class information
            this.Ticker = ticker;
            this.TimeZone = timezone;
            this.StartTime = st;
            this.EndTime = et;
            this.Frequency = freq;
            this.Field = field;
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

            if (!(obj is TimeSalesRequest))
            {
                return false;
            }

            // obj is known to be a TimeSalesRequest here, so the cast never yields null.
            return this.Equals(obj as TimeSalesRequest);
        }

        public bool Equals(TimeSalesRequest request)
        {
            if (request == null)
            {
                return false;
            }
            if (ReferenceEquals(this, request))
            {
                return true;
            }
            // Ticker uses ordinal, case-sensitive string equality, and every one of the six
            // members must match.
            return this.Ticker == request.Ticker &&
                this.Frequency.Equals(request.Frequency) &&
                this.StartTime.Equals(request.StartTime) &&
                this.EndTime.Equals(request.EndTime) &&
                this.Field.Equals(request.Field) &&
                this.TimeZone.Equals(request.TimeZone);
        }

        /// <summary>
        /// XOR of the six member hashes. Equal requests always hash alike because Equals compares
        /// the same members, though swapping StartTime and EndTime also leaves the hash unchanged.
        /// </summary>
        public override int GetHashCode()
        {
            // Simplest hash computing method :
            return this.Ticker.GetHashCode() ^
                this.Frequency.GetHashCode() ^
                this.StartTime.GetHashCode() ^
                this.EndTime.GetHashCode() ^
                this.Field.GetHashCode() ^
                this.TimeZone.GetHashCode();
        }
    }
}
