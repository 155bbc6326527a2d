/*
 * Carries one ticker's display figures, with price and percent fields starting at the NA.Val
 * marker and text fields at "--". It nests a comparer that treats two entries as equal when their
 * tickers match.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public class DataEntry
    {
        public DataEntry()
        {
            Ticker = "--";

            IdName = "--";

            BeginDateClosePrice = (double)NA.Val;

            EndDateClosePrice = (double)NA.Val;

            PercentChange = (double) NA.Val;
        }

        public string Ticker
        {
            get;
            set;
        }

        public string IdName
        {
            get;
            set;
        }

        public double BeginDateClosePrice
        {
            get;
            set;
        }

        public double EndDateClosePrice
        {
            get;
            set;
        }

        public double PercentChange
        {
            get;
            set;
        }

        /// <summary>
        /// Both typed interfaces are implemented so the same instance can be passed to
        /// SequenceEqual over List&lt;DataEntry&gt; in IndRelData and over
        /// List&lt;AbsoluteMultipleDataEntry&gt; in AbsoluteMultipleData.
        /// </summary>
        internal class MatchingFieldsComparer : IEqualityComparer<DataEntry>, IEqualityComparer<AbsoluteMultipleDataEntry>
        {
            public bool Equals(DataEntry x, DataEntry y)
            {
                // The same reference, including both null, is equal, and exactly one null is
                // unequal; otherwise only the Ticker strings are compared, ordinally.
                if (x == y)
                    return true;

                if (x == null || y == null)
                    return false;

                return x.Ticker == y.Ticker;
            }

            public int GetHashCode(DataEntry obj)
            {
                return obj?.Ticker.GetHashCode() ?? 0;
            }

            public bool Equals(AbsoluteMultipleDataEntry x, AbsoluteMultipleDataEntry y)
            {
                return Equals((DataEntry)x, y);
            }

            public int GetHashCode(AbsoluteMultipleDataEntry obj)
            {
                return GetHashCode((DataEntry)obj);
            }
        }
    }
}
