/*
 * Holds per-ticker figures for a PCM display in a main list and a benchmark list, along with a
 * date range on the PcmData base and a fixed benchmark visibility. Update folds one PcmPoint into
 * the matching entries; SameFields compares base fields, ordered tickers and visibility.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public class IndRelData : PcmData
    {
        public IndRelData(bool isBenchmarkSeriesVisible, IServiceProvider services) : base(services)
        {
            BeginDate = (DateTime)NA.Val;

            EndDate = (DateTime)NA.Val;

            Entries = new List<DataEntry>();

            BenchmarkEntry = new List<DataEntry>();

            // Fixed at construction because the setter is private. Collapsed rather than Hidden,
            // so a hidden benchmark series also takes no layout space.
            BenchmarkSeriesVisibility = isBenchmarkSeriesVisible ? Visibility.Visible : Visibility.Collapsed;
        }

        public List<DataEntry> Entries
        {
            get;
            set;
        }

        public List<DataEntry> BenchmarkEntry
        {
            get;
            set;
        }

        public Visibility BenchmarkSeriesVisibility
        {
            get;
            private set;
        }

        public override bool SameFields(PcmData other)
        {
            if (!base.SameFields(other))
                return false;

            // The cast throws InvalidCastException unless other is an IndRelData or a subclass.
            var other2 = (IndRelData)other;

            // Entries match by ticker and position only, so [A,B] against [B,A] differs while
            // changed prices alone do not.
            return other2.Entries.SequenceEqual(Entries, new DataEntry.MatchingFieldsComparer())
                   && other2.BenchmarkEntry.SequenceEqual(BenchmarkEntry, new DataEntry.MatchingFieldsComparer())
                   && other2.BenchmarkSeriesVisibility == BenchmarkSeriesVisibility;
        }

        public void Update(PcmPoint point)
        {
            // List.Find takes the first matching entry or null. A ticker found in both lists
            // updates both, and a point matching neither leaves the dates as they were.
            var entry = Entries.Find(e => e.Ticker == point.Ticker);

            var benchmarkEntry = BenchmarkEntry.Find(e => e.Ticker == point.Ticker);

            var entryUpdates = new List<DataEntry>();

            if (entry != null)
                entryUpdates.Add(entry);

            if (benchmarkEntry != null)
                entryUpdates.Add(benchmarkEntry);

            foreach (var e in entryUpdates)
            {
                e.IdName = point.IdName;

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

                // Only CLOSE_PRICE change points are stored; DataEntry has no return field, so
                // TOTAL_RETURN values are dropped here.
                if (point is ChangeValue changePoint && changePoint.DataType == SeriesDataType.CLOSE_PRICE)
                {
                    e.PercentChange = changePoint.Value;
                }
            }
        }
    }
}
