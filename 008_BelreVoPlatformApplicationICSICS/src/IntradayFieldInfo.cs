/*
 * Pairs a real-time field name with a time-sales field name and a BinStrategy. Equality covers all
 * three parts, so instances can serve as set members, as in IntradayRequest.Fields, and as hash
 * keys. IntradayGroup reads results by TimeSalesField. Two shared instances describe the last
 * date-time and last price fields, each using the same name for both sources and the Last
 * strategy.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using Core;
    using System;
    using System.Diagnostics.Contracts;

    public class IntradayFieldInfo : IEquatable<IntradayFieldInfo>
    {
        public readonly string RealTimeField;
        public readonly BinStrategy BinStrategy;
        public readonly string TimeSalesField;

        /// <summary>
        /// Both names must be non-empty; GetHashCode calls GetHashCode on each name, so a null name
        /// would throw there.
        /// </summary>
        public IntradayFieldInfo(string realTimeField, string timeSalesField, BinStrategy binStrategy)
        {
            Contract.Requires(!string.IsNullOrEmpty(realTimeField));
            Contract.Requires(!string.IsNullOrEmpty(timeSalesField));

            this.RealTimeField = realTimeField;
            this.TimeSalesField = timeSalesField;
            this.BinStrategy = binStrategy;
        }

        private static readonly IntradayFieldInfo _intradayDateTimeFieldInfo = new IntradayFieldInfo(
            realTimeField: "LAST_DATE_TIME_1",
            timeSalesField: "LAST_DATE_TIME_1",
            binStrategy: BinStrategy.Last);

        internal static IntradayFieldInfo IntradayDateTimeFieldInfo
        {
            get
            {
                return _intradayDateTimeFieldInfo;
            }
        }

        private static readonly IntradayFieldInfo _intradayPriceFieldInfo = new IntradayFieldInfo(
            realTimeField: "LAST_1",
            timeSalesField: "LAST_1",
            binStrategy: BinStrategy.Last);
        internal static IntradayFieldInfo IntradayPriceFieldInfo
        {
            get
            {
                return _intradayPriceFieldInfo;
            }
        }

        public override bool Equals(object other)
        {
            if (other == null)
            {
                return false;
            }
            if (!(other is IntradayFieldInfo))
            {
                return false;
            }
            return this.Equals((IntradayFieldInfo)other);
        }
        public bool Equals(IntradayFieldInfo other)
        {
            if (other == null)
            {
                return false;
            }
            // All three parts must match. Names are compared with case-sensitive ordinal string
            // equality, so "LAST_1" and "last_1" give unequal infos.
            return this.RealTimeField == other.RealTimeField
                && this.TimeSalesField == other.TimeSalesField
                && this.BinStrategy == other.BinStrategy;
        }

        public override int GetHashCode()
        {
            // XOR of the three hashes keeps equal infos hashing alike, as Equals requires.
            // Swapping the two names yields the same hash, which only causes a collision, not a
            // wrong match.
            return this.RealTimeField.GetHashCode()
                ^ this.TimeSalesField.GetHashCode()
                ^ this.BinStrategy.GetHashCode();
        }

        public override string ToString()
        {
            // The bin strategy is shown by its GetDescription text, not by its enum member name.
            string output = string.Format("Real time field {0}, TimeSales field {1}, BinStrategy {2}",
                this.RealTimeField,
                this.TimeSalesField,
                this.BinStrategy.GetDescription());
            Contract.Ensures(output != null);
            return output;
        }
    }
}
