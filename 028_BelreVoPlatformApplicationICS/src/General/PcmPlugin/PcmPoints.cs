/*
 * Result point types for PCM output. A base class holds the ticker, id name and data type.
 * Subclasses add a change value over a date range, one dated point inside a range, or a begin and
 * end dated pair.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    public class PcmPoint
    {
        public string Ticker { get; set; }

        public string IdName { get; set; }

        public SeriesDataType DataType { get; set; }
    }


    public class ChangeValue : PcmPoint
    {
        public double Value { get; set; }

        public DateTime StartDate { get; set; }

        public DateTime EndDate { get; set; }
    }

    public class PointInRange<T> : PcmPoint
    {
        /// <summary>
        /// Point is created up front so callers can set Point.Value and Point.ValueDate without a
        /// null check.
        /// </summary>
        public PointInRange()
        {
            Point = new DateDataPair<T>();
        }

        public DateTime StartDate { get; set; }

        public DateTime EndDate { get; set; }

        public ValueType ValueType { get; set; }

        public DateDataPair<T> Point { get; set; }
    }

    public class PointPair<T> : PcmPoint
    {
        /// <summary>
        /// Both points are created up front for the same reason.
        /// </summary>
        public PointPair()
        {
            BeginPoint = new DateDataPair<T>();
            EndPoint = new DateDataPair<T>();
        }
        public DateDataPair<T> BeginPoint { get; set; }

        public DateDataPair<T> EndPoint { get; set; }
    }

    public class DateDataPair<T>
    {
        public T Value { get; set; }

        public DateTime ValueDate { get; set; }
    }
}
