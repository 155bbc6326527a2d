using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Utilities;
using IComparable = System.IComparable;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
    /// <summary>
    ///     A stack of the data points of one data object, taken from the last point to the first.
    /// </summary>
    public class DataBucketSnapshot
    {
        /// <summary>
        /// Orders buckets so the one whose top point has the largest X comes out of a priority
        /// queue first, given the queue dequeues the lowest-ranked item.
        /// </summary>
        public static readonly IComparer<DataBucketSnapshot> DecendingByTopItem = new CompareByTopX();

        private readonly Stack<DataPoint> _dataPoints;

        private readonly string _icsDataName;

        /// <summary>
        ///     Construct a new Snapshot.
        /// </summary>
        /// <param name="points"></param>
        public DataBucketSnapshot(IEnumerable<DataPoint> points)
        {
            // A Stack built from a sequence pops the last element first, so Pop walks the points
            // from last to first.
            _dataPoints = new Stack<DataPoint>(points);
        }

        /// <summary>
        ///     Construct a new data bucket.
        /// </summary>
        /// <param name="icsData"></param>
        /// <param name="primaryData"></param>
        /// <param name="primaryDataPoints"></param>
        /// <param name="fromIndex">the starting point we want for the new bucket</param>
        public DataBucketSnapshot(ICS_Data icsData, ICS_Data primaryData, IList<DataPoint> primaryDataPoints, int fromIndex)
        {
            if (null == icsData) throw new ArgumentNullException("icsData");
            if (null == primaryData) throw new ArgumentNullException("primaryData");
            if (null == primaryDataPoints) throw new ArgumentNullException("primaryDataPoints");

            _icsDataName = icsData.Y.Name;

            // Materialized once so the loop can index into it; the loop stops at the shorter of
            // this list and primaryDataPoints.
            var unscaledYData = icsData.GetUnscaledDataPoints().ToList();
            // Built from the first point, but never applied to any value in this constructor.
            Func<IComparable, IComparable> xPrepFunc = null;
            _dataPoints = new Stack<DataPoint>(unscaledYData.Count);
            var xysReversed = primaryData.AreXYReversed();

            // A fromIndex at or past either count leaves the stack empty; callers must check Any
            // before Pop or Peek.
            for (var i = fromIndex; i < unscaledYData.Count && i < primaryDataPoints.Count; ++i)
            {
                if (null == xPrepFunc)
                    xPrepFunc = TableHelpers.GetXPrepFunction(primaryDataPoints[i].X.Value, primaryData.GetDataTypes().X);

                if (false == xysReversed)
                {
                    // X comes from the primary data and Y from this data at the same index, so
                    // every bucket of a series shares the primary X values.
                    _dataPoints.Push(new DataPoint(primaryDataPoints[i].X.Value, unscaledYData[i].Y.Value));
                }
                else
                {
                    // With reversed axes the primary Y is used as the key and this data's X as the
                    // value.
                    _dataPoints.Push(new DataPoint(primaryDataPoints[i].Y.Value, unscaledYData[i].X.Value));
                }
            }
        }

        /// <summary>
        ///     Exposes the underlying data for read but not write purposes
        /// </summary>
        public IEnumerable<DataPoint> BucketData
        {
            get { return _dataPoints; }
        }

        /// <summary>
        ///     The name of the data that this DataViewColumn is associated with.
        /// </summary>
        public string AssociatedIcsDataName
        {
            get { return _icsDataName; }
        }

        public DataPoint Pop()
        {
            return _dataPoints.Pop();
        }

        private DataPoint Peek()
        {
            return _dataPoints.Peek();
        }

        public bool Any()
        {
            return _dataPoints.Any();
        }

        /// <summary>
        ///     <para>Returns a Decending list of all of the tabs sorted by their peek item.</para>
        /// </summary>
        private class CompareByTopX : IComparer<DataBucketSnapshot>
        {
            public int Compare(DataBucketSnapshot lhs, DataBucketSnapshot rhs)
            {
                // Operands are swapped on purpose: comparing rhs to lhs reverses the natural
                // order.
                IComparable left = rhs.Peek().X.Value;
                IComparable right = lhs.Peek().X.Value;

                // With mixed types NA ranks below any other value, so CompareTo is only called on
                // values of the same type.
                if (left.GetType() != right.GetType()) //if they are different types
                    return (left is NA) ? 1 : -1; //NA should always be less
                                                  //ensures that dates, decimals and strings are properly compared

                return left.CompareTo(right);
            }
        }
    }
}
