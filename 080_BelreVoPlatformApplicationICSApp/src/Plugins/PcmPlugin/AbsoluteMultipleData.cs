/*
 * Holds per-ticker figures for a PCM display in a main list and a benchmark list, plus a date
 * range on the PcmData base. Update folds one PcmPoint into the matching entries, and SameFields
 * compares two instances by base fields and ordered tickers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public class AbsoluteMultipleData : PcmData
    {
        /// <summary>
        /// Dates start at the NA.Val marker and both lists start empty, so Update changes nothing
        /// until entries are added.
        /// </summary>
        public AbsoluteMultipleData(IServiceProvider services) : base(services)
        {
            BeginDate = (DateTime)NA.Val;

            EndDate = (DateTime)NA.Val;

            Entries = new List<AbsoluteMultipleDataEntry>();

            BenchmarkEntry = new List<AbsoluteMultipleDataEntry>();
        }

        public override bool SameFields(PcmData other)
        {
            if (!base.SameFields(other))
                return false;

            // The cast throws InvalidCastException unless other is an AbsoluteMultipleData or a
            // subclass.
            var other2 = (AbsoluteMultipleData)other;

            // Only tickers and their order count: [A,B] against [B,A] is unequal, while the same
            // tickers with different prices are equal.
            return other2.Entries.SequenceEqual(Entries, new DataEntry.MatchingFieldsComparer())
                   && other2.BenchmarkEntry.SequenceEqual(BenchmarkEntry, new DataEntry.MatchingFieldsComparer());
        }

        public List<AbsoluteMultipleDataEntry> Entries
        {
            get;
            set;
        }

        public List<AbsoluteMultipleDataEntry> BenchmarkEntry
        {
            get;
            set;
        }

        public void Update(PcmPoint point)
        {
            // Find returns the first match or null. A ticker present in both lists updates both
            // entries, and one found in neither leaves the dates untouched too.
            var entry = Entries.Find(e => e.Ticker == point.Ticker);

            var benchmarkEntry = BenchmarkEntry.Find(e => e.Ticker == point.Ticker);

            var entryUpdates = new List<AbsoluteMultipleDataEntry>();

            if (entry != null)
                entryUpdates.Add(entry);

            if (benchmarkEntry != null)
                entryUpdates.Add(benchmarkEntry);

            foreach (var e in entryUpdates)
            {
                e.IdName = point.IdName;

                // Any range point moves the shared dates whatever its data type; only CLOSE_PRICE
                // also fills the entry's begin and end prices.
                if (point is PointPair<double> dateRangePoint)
                {
                    BeginDate = dateRangePoint.BeginPoint.ValueDate;

                    EndDate = dateRangePoint.EndPoint.ValueDate;

                    if (point.DataType == SeriesDataType.CLOSE_PRICE)
                    {
                        e.BeginDateClosePrice = dateRangePoint.BeginPoint.Value;

                        e.EndDateClosePrice = dateRangePoint.EndPoint.Value;
                    }
                }

                if (point is ChangeValue changePoint)
                {
                    if (changePoint.DataType == SeriesDataType.CLOSE_PRICE)
                    {
                        e.PercentChange = changePoint.Value;
                    }

                    else if (changePoint.DataType == SeriesDataType.TOTAL_RETURN)
                    {
                        e.PercentReturn = changePoint.Value;
                    }
                }
            }
        }
    }
}
